''' <summary>
''' Checks GetDocumentList against rows it writes itself: it deletes and reinserts six documents of
''' matters LST/0001 and LST/0002, so each run starts from the same rows. The rows are chosen to hit
''' each filter: a .pdf that no kind lists, an upper-case .XLSX extension, three documents in folder
''' 7, and a letter of the other matter that must never appear. The Names helper reduces each call
''' to its document names, compared in order. The last call checks that the kept item carries its
''' row's path and track reference unchanged.
''' </summary>
Public Class DocumentListTests

    <Fact>
    Public Sub GetDocumentList_GivesTheMattersDocumentsOfEachKind_BySearchTextAndFolder()
        Run("DELETE FROM Documents WHERE Matter IN (@p0, @p1)", "LST/0001", "LST/0002")
        Run("INSERT INTO Documents (TrackReference, Matter, FolderID, Document, FilePath) VALUES " &
            "(8101, @p0, 0, @p2, @p3), (8102, @p0, 7, @p4, @p5), (8103, @p0, 7, @p6, @p7), (8104, @p0, 7, @p8, @p9), (8105, @p0, 0, @p10, @p11), (8106, @p1, 0, @p12, @p13)",
            "LST/0001", "LST/0002", "Letter to Bank", "C:\Docs\letter.docx", "Bank statement", "C:\Docs\statement.XLSX", "Pitch", "C:\Docs\pitch.pptx",
            "Bank memo", "C:\Docs\memo.doc", "Bank scan", "C:\Docs\scan.pdf", "Other letter", "C:\Docs\other.docx")
        Dim oMatter As New MatterItem With {.Code = "LST/0001"}
        Dim Names = Function(nFolderID As Integer, nKind As DocumentListItem.ListDocumentType, sSearchText As String) DocumentListItem.GetDocumentList(oMatter, nFolderID, nKind, sSearchText).Select(Function(oDocument) oDocument.DocumentName)

        Assert.Equal({"Bank memo", "Letter to Bank"}, Names(0, DocumentListItem.ListDocumentType.Document, String.Empty))
        Assert.Equal({"Bank statement"}, Names(0, DocumentListItem.ListDocumentType.Spreadsheet, String.Empty))
        Assert.Equal({"Pitch"}, Names(0, DocumentListItem.ListDocumentType.Presentation, String.Empty))
        Assert.Equal({"Letter to Bank"}, Names(0, DocumentListItem.ListDocumentType.Document, "LETTER"))
        Assert.Equal({"Bank memo"}, Names(7, DocumentListItem.ListDocumentType.Document, String.Empty))

        Dim oItem As DocumentListItem = Assert.Single(DocumentListItem.GetDocumentList(oMatter, 0, DocumentListItem.ListDocumentType.Spreadsheet, "bank"))
        Assert.Equal("C:\Docs\statement.XLSX", oItem.FilePath)
        Assert.Equal(8102, oItem.TrackReference)
    End Sub

End Class
