Imports System.Data.OleDb

''' <summary>
''' One entry of a matter's document list, made from a row of ky_NETSPGetMatterDocuments and kept
''' only when its file suits the kind of list asked for.
''' </summary>
Public Class DocumentListItem

    Public Enum ListDocumentType
        Document
        Spreadsheet
        Presentation
    End Enum

    ''' <summary>
    ''' The file extensions of each kind: Word, Excel and PowerPoint files.
    ''' </summary>
    Private Shared ReadOnly mExtensions As New Dictionary(Of ListDocumentType, String()) From {
        {ListDocumentType.Document, {".doc", ".docx", ".docm", ".dot", ".dotx", ".dotm", ".rtf"}},
        {ListDocumentType.Spreadsheet, {".xls", ".xlsx", ".xlsm", ".xlt", ".xltx", ".xltm", ".csv"}},
        {ListDocumentType.Presentation, {".ppt", ".pptx", ".pptm", ".pot", ".potx", ".potm", ".pps", ".ppsx"}}}

    Public Property DocumentName As String
    Public Property FilePath As String
    ''' <summary>
    ''' Set to the kind the list was asked for, not read from the row; the file's extension only
    ''' decides whether the row is kept.
    ''' </summary>
    Public Property DocumentType As ListDocumentType
    Public Property RowIMDocID As String
    Public Property TrackReference As Integer

    ''' <summary>
    ''' The matter's documents in the folder (0 for all of them) whose file is of the kind asked for and
    ''' whose name holds the search text, in any case.
    ''' </summary>
    Public Shared Function GetDocumentList(oMatter As MatterItem, nFolderID As Integer, nListDocumentType As ListDocumentType, sSearchText As String) As List(Of DocumentListItem)
        Dim oMatterCode As New OleDbParameter("@Matter", OleDbType.VarChar, 20)
        oMatterCode.Value = oMatter.Code
        Dim oFolderID As New OleDbParameter("@FolderID", OleDbType.Integer, 4)
        oFolderID.Value = nFolderID

        Dim oDocuments As New List(Of DocumentListItem)
        Using oData As New EvlavelData.KHData
            ' Only the first table is read, and kept rows stay in the order the procedure returns
            ' them.
            For Each oRow As DataRow In oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetMatterDocuments]", {oMatterCode, oFolderID}, True).Tables(0).Rows
                ' CInt throws on a DBNull TrackReference, so every row needs a number there.
                Dim oItem As New DocumentListItem With {
                    .DocumentName = oRow("Document").ToString(),
                    .FilePath = oRow("FilePath").ToString(),
                    .DocumentType = nListDocumentType,
                    .RowIMDocID = oRow("IMDocID").ToString(),
                    .TrackReference = CInt(oRow("TrackReference"))}
                ' GetExtension keeps the dot and lowering it matches the lower-case table:
                ' "statement.XLSX" gives ".xlsx", in the Spreadsheet list; no extension gives ""
                ' and the row is dropped. An empty search text keeps every name, since IndexOf
                ' gives 0 for it; Nothing throws.
                If mExtensions(nListDocumentType).Contains(IO.Path.GetExtension(oItem.FilePath).ToLower()) AndAlso oItem.DocumentName.IndexOf(sSearchText, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    oDocuments.Add(oItem)
                End If
            Next
        End Using
        Return oDocuments
    End Function

End Class
