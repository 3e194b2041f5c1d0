-- The rows that the example needs, loaded afresh on each run: handler EXAMPLE's iManage account; the
-- integration on, with a REST server whose address names the folder example/ and its database IMANAGE
-- (example/IMANAGE); matter EXAMPLE/0001, filed in iManage as 1001.0001; and its tracked letter 9001,
-- example/Letter.txt, of class LET, which is iManage's LETTER.
DELETE FROM UserSettings WHERE Handler = 'EXAMPLE';
INSERT INTO UserSettings VALUES ('EXAMPLE', 'IManageUserID', 'DUaUZTlPmdd8ufMUyB940g=='), ('EXAMPLE', 'IManagePassword', 'PKcMzbredfhn8oE0uPSoig==');
DELETE FROM IManageConfig;
INSERT INTO IManageConfig VALUES (1, 'IMANAGE', 'https://example', '');
REPLACE INTO IManageMatters VALUES ('EXAMPLE/0001', '1001', '0001', '1001.0001');
DELETE FROM IManageClassReferences WHERE EvlavelClass = 'LET';
INSERT INTO IManageClassReferences VALUES ('LET', 'LETTER');
DELETE FROM IManageClassFolders WHERE IManageClass = 'LETTER';
INSERT INTO IManageClassFolders VALUES ('LETTER', 'Documents\\Letters');
REPLACE INTO Documents VALUES (9001, 'EXAMPLE/0001', 0, 'Letter to the client', 'example/Letter.txt', 'LET', NULL);
