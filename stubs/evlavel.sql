-- Stand-in for the Evlavel SQL Server database: the plainest tables, and the procedures that the library
-- and the stand-ins call, returning the columns that the code reads. stubs/start-db loads it.

CREATE DATABASE IF NOT EXISTS dbo;
USE dbo;

CREATE TABLE IF NOT EXISTS UserSettings (Handler VARCHAR(10), Setting VARCHAR(50), Value TEXT, PRIMARY KEY (Handler, Setting));
CREATE TABLE IF NOT EXISTS SystemSettings (Name VARCHAR(50) PRIMARY KEY, Value TEXT);
CREATE TABLE IF NOT EXISTS IManageConfig (Active INT, IManageDatabase VARCHAR(50), IManageInstance VARCHAR(255), MatterField VARCHAR(50));
CREATE TABLE IF NOT EXISTS IManageMatters (Matter VARCHAR(20) PRIMARY KEY, IManageClient VARCHAR(50), IManageMatterNumber VARCHAR(50), IManageMatter VARCHAR(100));
CREATE TABLE IF NOT EXISTS IManageClassReferences (EvlavelClass VARCHAR(20), IManageClass VARCHAR(50));
CREATE TABLE IF NOT EXISTS IManageClassFolders (IManageClass VARCHAR(50), IManageFolder VARCHAR(255));
-- Matter codes are "client/number".
CREATE TABLE IF NOT EXISTS Matters (Code VARCHAR(20) PRIMARY KEY, Name VARCHAR(100), Description VARCHAR(255), Handler VARCHAR(10), Closed CHAR(1) DEFAULT 'N');
-- A folder with parentid 0 hangs under the matter's root.
CREATE TABLE IF NOT EXISTS DocFolders (id INT PRIMARY KEY, Matter VARCHAR(20), parentid INT DEFAULT 0, name VARCHAR(100));
CREATE TABLE IF NOT EXISTS Documents (TrackReference INT PRIMARY KEY, Matter VARCHAR(20), FolderID INT DEFAULT 0, Document VARCHAR(255), FilePath VARCHAR(500), DocClass VARCHAR(20), IMDocID VARCHAR(20));

CREATE OR REPLACE PROCEDURE Ky_NETGetUserSettings(IN pHandler VARCHAR(10), IN pSetting VARCHAR(50))
    SELECT Value FROM UserSettings WHERE Handler = pHandler AND Setting = pSetting;

CREATE OR REPLACE PROCEDURE ky_NETGetSystemSetting(IN pName VARCHAR(50))
    SELECT Value FROM SystemSettings WHERE Name = pName;

CREATE OR REPLACE PROCEDURE ky_NETSPCheckImanageActive()
    SELECT Active AS ACTIVE FROM IManageConfig;

CREATE OR REPLACE PROCEDURE ky_NETSPGetImanageCfg()
    SELECT IManageDatabase, IManageInstance, MatterField FROM IManageConfig;

CREATE OR REPLACE PROCEDURE ky_NETSPGetIManageMatterAndClientNumber(IN pMatter VARCHAR(20))
    SELECT IManageClient, IManageMatterNumber, IManageMatter FROM IManageMatters WHERE Matter = pMatter;

CREATE OR REPLACE PROCEDURE ky_NETSPListIManageClassFolders()
    SELECT IManageClass FROM IManageClassFolders;

CREATE OR REPLACE PROCEDURE ky_NETSPListIManageClassReferences()
    SELECT EvlavelClass, IManageClass FROM IManageClassReferences;

-- The iManage class is the reference of the document's class, and its location that class's folder.
CREATE OR REPLACE PROCEDURE ky_NETSPIMGetDocInfo(IN pTrackReference INT)
    SELECT d.FilePath, m.IManageMatter AS IMatter, d.IMDocID, d.Document, d.DocClass AS DOCCLASS, r.IManageClass AS IMCLASS, f.IManageFolder AS IMLOCATION
    FROM Documents d
    LEFT JOIN IManageMatters m ON m.Matter = d.Matter
    LEFT JOIN IManageClassReferences r ON r.EvlavelClass = d.DocClass
    LEFT JOIN IManageClassFolders f ON f.IManageClass = r.IManageClass
    WHERE d.TrackReference = pTrackReference;

CREATE OR REPLACE PROCEDURE ky_NETSPStoreIMTrackRef(IN pTrackReference INT, IN pDocID VARCHAR(20))
    UPDATE Documents SET IMDocID = pDocID WHERE TrackReference = pTrackReference;

-- Folder 0 is all of the matter's documents.
CREATE OR REPLACE PROCEDURE ky_NETSPGetMatterDocuments(IN pMatter VARCHAR(20), IN pFolderID INT)
    SELECT TrackReference, Document, FilePath, IMDocID FROM Documents
    WHERE Matter = pMatter AND (pFolderID = 0 OR FolderID = pFolderID) ORDER BY Document;

CREATE OR REPLACE PROCEDURE ky_NETSPGetMatterDocFolderTree(IN pMatter VARCHAR(20))
    SELECT id, parentid, name FROM DocFolders WHERE Matter = pMatter ORDER BY name;

DELIMITER //

-- Sets 9 and 10 hold the longest client code and matter number; the sets before them are not read.
CREATE OR REPLACE PROCEDURE ky_NETWizFetchMatterWizardData(IN pLoginHandlerCode VARCHAR(10))
BEGIN
    SELECT 0 AS Unused; SELECT 0 AS Unused; SELECT 0 AS Unused; SELECT 0 AS Unused; SELECT 0 AS Unused;
    SELECT 0 AS Unused; SELECT 0 AS Unused; SELECT 0 AS Unused; SELECT 0 AS Unused;
    SELECT MAX(CHAR_LENGTH(SUBSTRING_INDEX(Code, '/', 1))) AS MaxCLCode FROM Matters HAVING MaxCLCode IS NOT NULL;
    SELECT MAX(CHAR_LENGTH(SUBSTRING_INDEX(Code, '/', -1))) AS MaxMatNum FROM Matters HAVING MaxMatNum IS NOT NULL;
END //

-- The filter is <search handler="" closed="N" howmany="500" search="" ... />: an empty handler or search
-- text matches every matter, and closed="N" leaves out closed ones.
CREATE OR REPLACE PROCEDURE ky_NETSPXMLMatterSearch2(IN pSearch TEXT)
BEGIN
    DECLARE sHandler VARCHAR(10) DEFAULT ExtractValue(pSearch, '/search/@handler');
    DECLARE sClosed VARCHAR(1) DEFAULT ExtractValue(pSearch, '/search/@closed');
    DECLARE nHowMany INT DEFAULT ExtractValue(pSearch, '/search/@howmany');
    DECLARE sText VARCHAR(255) DEFAULT ExtractValue(pSearch, '/search/@search');
    SELECT Code, Name, Description FROM Matters
    WHERE (sHandler = '' OR Handler = sHandler) AND (sClosed <> 'N' OR Closed = 'N')
      AND CONCAT_WS(' ', Code, Name, Description) LIKE CONCAT('%', sText, '%')
    ORDER BY Code LIMIT nHowMany;
END //

DELIMITER ;
