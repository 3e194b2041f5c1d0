''' <summary>
''' StoreFile and ListIMDocs against a store in a folder of its own, which the server setting names.
''' </summary>
Public Class FilingTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance of this class, so every test gets a fresh temporary folder
    ''' that acts as the iManage server, and Dispose removes it afterwards.
    ''' </summary>
    Private ReadOnly msStore As String = Directory.CreateTempSubdirectory("imanage").FullName
    ''' <summary>
    ''' The folder is named TESTDB to match the database name that SetIManageConfig writes by
    ''' default; the tests expect filed copies and .profile files to land here.
    ''' </summary>
    Private ReadOnly msDatabase As String = Directory.CreateDirectory(Path.Combine(msStore, "TESTDB")).FullName

    ''' <summary>
    ''' The rows for both test matters and all class mappings are cleared and rewritten, so each
    ''' test starts from the same state whatever earlier tests left in the shared database.
    ''' </summary>
    Public Sub New()
        SetIManageConfig(1, msStore)
        Run("DELETE FROM Documents WHERE Matter IN (@p0, @p1)", "FIL/0001", "FIL/0002")
        Run("DELETE FROM IManageMatters WHERE Matter IN (@p0, @p1)", "FIL/0001", "FIL/0002")
        ' FIL/0001 maps to 5678.0001, but FIL/0002 maps to plain 5678 with no dot, which StoreFile
        ' is expected to refuse.
        Run("INSERT INTO IManageMatters VALUES (@p0, @p1, @p2, @p3), (@p4, @p1, @p5, @p1)", "FIL/0001", "5678", "0001", "5678.0001", "FIL/0002", String.Empty)
        Run("DELETE FROM IManageClassReferences")
        Run("DELETE FROM IManageClassFolders")
        ' The row with an empty first column maps to GENERAL and is the fallback reference that
        ' the class test depends on.
        Run("INSERT INTO IManageClassReferences VALUES (@p0, @p1), (@p2, @p3), (@p4, @p5)", "LET", "LETTER", "MEMO", "MEMOS", String.Empty, "GENERAL")
        ' LETTER is the only class given a folder here, so it is the only listed class unless a
        ' test adds another.
        Run("INSERT INTO IManageClassFolders VALUES (@p0, @p1)", "LETTER", "Documents\Letters")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msStore, True)
    End Sub

    ''' <summary>
    ''' The file's text is its own name, so a filed copy can be checked by content. The description
    ''' is the name without its extension plus " to file", so "Letter.docx" becomes "Letter to
    ''' file". With bWriteFile off, the row points at a file that does not exist.
    ''' </summary>
    Private Function AddDocument(nTrackReference As Integer, sMatter As String, sFileName As String, sDocClass As String, Optional bWriteFile As Boolean = True) As String
        Dim sFilePath As String = Path.Combine(msStore, sFileName)
        If bWriteFile Then File.WriteAllText(sFilePath, sFileName)
        Run("INSERT INTO Documents VALUES (@p0, @p1, 0, @p2, @p3, @p4, NULL)", nTrackReference, sMatter, Path.GetFileNameWithoutExtension(sFileName) & " to file", sFilePath, sDocClass)
        Return nTrackReference.ToString()
    End Function

    Private Function ListedDocuments() As Xml.XmlNodeList
        Return IManageHandler.ListIMDocs("FIL/0001", "5678.0001").SelectNodes("/IMDocs/Doc")
    End Function

    <Fact>
    Public Sub StoreFile_FilesATrackedDocumentOnce_AndListIMDocsListsIt()
        Dim sTrackReference As String = AddDocument(8001, "FIL/0001", "Letter.docx", "LET")
        Assert.Equal("1", IManageHandler.StoreFile(sTrackReference))
        ' Filing the same reference a second time still returns "1", so no second copy is
        ' expected.
        Assert.Equal("1", IManageHandler.StoreFile(sTrackReference))
        Assert.Equal("Letter.docx", File.ReadAllText(Path.Combine(msDatabase, "1.docx")))

        Dim oDocument As Xml.XmlNode = Assert.Single(ListedDocuments())
        Assert.Equal("1", oDocument.Attributes("DocId").Value)
        Assert.Equal("Letter to file", oDocument.Attributes("Description").Value)
        Assert.Equal("WORDX", oDocument.Attributes("TypeId").Value)
        Assert.Equal("LETTER", oDocument.Attributes("ClassId").Value)
    End Sub

    <Fact>
    Public Sub StoreFile_FilesNothing_ForAMissingFile_AnIManageMatterWithoutADot_OrNoTrackReference()
        ' A missing file, a matter mapped without a dot and an empty reference each give an empty
        ' result, and the final check shows that none of them wrote anything.
        Assert.Equal(String.Empty, IManageHandler.StoreFile(AddDocument(8002, "FIL/0001", "Missing.docx", "LET", bWriteFile:=False)))
        Assert.Equal(String.Empty, IManageHandler.StoreFile(AddDocument(8003, "FIL/0002", "Memo.docx", "LET")))
        Assert.Equal(String.Empty, IManageHandler.StoreFile(String.Empty))
        Assert.Empty(Directory.GetFiles(msDatabase))
    End Sub

    <Fact>
    Public Sub StoreFile_FilesUnderAListedClass_ElseTheReferenceWithoutAnEvlavelClass_ElseDOC_WithTheDefaultsForAnEmptyClassOrFolder()
        ' With these settings removed, the defaults LEGAL and Documents\Legal apply, as
        ' SettingsTests shows.
        Run("DELETE FROM SystemSettings WHERE Name IN (@p0, @p1)", "IManageDefaultClass", "IManageDefaultFolder")
        Run("INSERT INTO IManageClassFolders VALUES (@p0, @p1)", "LEGAL", String.Empty)
        IManageHandler.StoreFile(AddDocument(8004, "FIL/0001", "Letter.docx", "LET"))
        IManageHandler.StoreFile(AddDocument(8005, "FIL/0001", "Memo.docx", "MEMO"))
        ' DocIds follow the order of filing, not the track reference, so 8007 becomes 3 and 8006
        ' becomes 4. MEMO maps to MEMOS, which has no folder row, so GENERAL is expected. FORM has
        ' no reference, so the default class LEGAL is expected.
        IManageHandler.StoreFile(AddDocument(8007, "FIL/0001", "Form.docx", "FORM"))
        ' Once the fallback reference is gone, the next MEMO document has no listed class to fall
        ' back on and is expected as DOC.
        Run("DELETE FROM IManageClassReferences WHERE EvlavelClass = @p0", String.Empty)
        IManageHandler.StoreFile(AddDocument(8006, "FIL/0001", "Note.docx", "MEMO"))

        Assert.Equal({"LETTER", "GENERAL", "LEGAL", "DOC"}, ListedDocuments().Cast(Of Xml.XmlNode).Select(Function(oDocument) oDocument.Attributes("ClassId").Value))
        ' Profile 3 is LEGAL, whose folder row is empty, so the default folder is expected in its
        ' place.
        Assert.Equal({"Documents\Letters", "Documents\Legal"}, {1, 3}.Select(Function(n) XElement.Load(Path.Combine(msDatabase, n & ".profile")).@DestinationFolderPath))
    End Sub

    ''' <summary>
    ''' The number and version 5678 and 0001 match the 5678.0001 mapping that ListedDocuments asks
    ''' for. FileModifyDate comes back as DocumentDate, year, month and day followed by the time.
    ''' </summary>
    Private Sub WriteProfile(nNumber As Integer, ParamArray oAttributes As XAttribute())
        Call New XElement("Document", New XAttribute("ExternalDocumentNumber", "5678"), New XAttribute("ExternalVersionNumber", "0001"),
                          New XAttribute("FileModifyDate", New Date(2026, 11, 30, 14, 5, 0)), oAttributes).Save(Path.Combine(msDatabase, nNumber & ".profile"))
    End Sub

    <Fact>
    Public Sub ListIMDocs_GivesEMailsTheirSenderRecipientsAndSentDate_AndPlainDocumentsNone()
        ' The lower-case class is expected back upper-cased. Custom13 becomes EmailFrom, Custom14
        ' and Custom15 are joined with "; " into EmailTo, and Custom21 becomes EmailSent.
        WriteProfile(1, New XAttribute("DocumentType", "MIME"), New XAttribute("DocumentClass", "e-mail"), New XAttribute("Description", "Offer"),
                     New XAttribute("Custom13", "Ann"), New XAttribute("Custom14", "Bob"), New XAttribute("Custom15", "Cat"), New XAttribute("Custom21", New Date(2026, 12, 1, 9, 30, 0)))
        ' A blank recipient and no sender are both expected as "[undisclosed]", and no EmailSent
        ' attribute appears without Custom21.
        WriteProfile(2, New XAttribute("DocumentType", "MIME"), New XAttribute("DocumentClass", "E-MAIL"), New XAttribute("Custom15", " "))
        ' A WORDX profile gets empty e-mail attributes even though Custom13 is set.
        WriteProfile(3, New XAttribute("DocumentType", "WORDX"), New XAttribute("DocumentClass", "legal"), New XAttribute("Custom13", "Ann"))
        ' The number 9999 does not match 5678, so this profile is left out and three documents are
        ' expected.
        Call New XElement("Document", New XAttribute("ExternalDocumentNumber", "9999"), New XAttribute("ExternalVersionNumber", "0001")).Save(Path.Combine(msDatabase, "4.profile"))

        Dim oDocuments As Xml.XmlNodeList = ListedDocuments()
        Assert.Equal(3, oDocuments.Count)
        Assert.Equal("<Doc DocId=""1"" Description=""Offer"" ClassId=""E-MAIL"" TypeId=""MIME"" EmailFrom=""Ann"" EmailTo=""Bob; Cat"" EmailSent=""20261201 09:30:00"" DocumentDate=""20261130 14:05:00"" />", oDocuments(0).OuterXml)
        Assert.Equal("<Doc DocId=""2"" Description="""" ClassId=""E-MAIL"" TypeId=""MIME"" EmailFrom=""[undisclosed]"" EmailTo=""[undisclosed]"" DocumentDate=""20261130 14:05:00"" />", oDocuments(1).OuterXml)
        Assert.Equal("<Doc DocId=""3"" Description="""" ClassId=""LEGAL"" TypeId=""WORDX"" EmailFrom="""" EmailTo="""" DocumentDate=""20261130 14:05:00"" />", oDocuments(2).OuterXml)
    End Sub

    <Fact>
    Public Sub ListIMDocs_GivesOnlyTheRoot_ForNoIManageMatter_OrAServerThatIsNotThere()
        WriteProfile(1, New XAttribute("DocumentType", "WORDX"))
        ' An empty iManage matter gives only the root element, even though a profile is present.
        Assert.Equal("<IMDocs />", IManageHandler.ListIMDocs("FIL/0001", String.Empty).OuterXml)
        ' Pointing the server at a folder that does not exist is expected to give no Doc elements.
        SetIManageConfig(1, Path.Combine(msStore, "gone"))
        Assert.Empty(ListedDocuments())
    End Sub

End Class
