Imports System.Data.OleDb
Imports KHCommonControls.SharedProc

Public Class DocumentSelector

    Private Sub New()
    End Sub

#Region "Shared Methods"

    ''' <summary>
    ''' Shows the selector window modally and returns the chosen document's file path. It returns an
    ''' empty string when the dialog is cancelled, closed without a true result, or confirmed with
    ''' nothing selected.
    ''' </summary>
    Public Shared Function SelectDocument(ByVal nOwner As IntPtr, ByVal SelectDocType As DocumentType) As String
        Dim oWindow As New DocumentSelectorWindow
        If nOwner <> IntPtr.Zero Then
            ' Setting Owner through WindowInteropHelper lets a non-WPF window handle parent this
            ' WPF dialog. A zero handle skips this, and the window opens unowned.
            Dim wi As New System.Windows.Interop.WindowInteropHelper(oWindow)
            wi.Owner = nOwner
            wi = Nothing
		End If
		' Maps the public enum onto the window's list filter. Any other value leaves
		' DoListDocumentType at whatever the window already holds.
		Select Case SelectDocType
			Case DocumentType.Word
				oWindow.DoListDocumentType = KHDocumentSelector.DocumentListItem.ListDocumentType.Document
			Case DocumentType.Excel
				oWindow.DoListDocumentType = KHDocumentSelector.DocumentListItem.ListDocumentType.Spreadsheet
			Case DocumentType.Powerpoint
				oWindow.DoListDocumentType = KHDocumentSelector.DocumentListItem.ListDocumentType.Presentation
		End Select
		' ShowDialog returns a nullable Boolean, and GetValueOrDefault turns Nothing into False.
		' Only an explicit True result counts as confirmation.
		If oWindow.ShowDialog.GetValueOrDefault Then
			If oWindow.SelectedDocument IsNot Nothing Then
				SelectDocument = oWindow.SelectedDocument.FilePath
			Else
				SelectDocument = String.Empty
			End If
		Else
			SelectDocument = String.Empty
		End If
	End Function

	Public Shared ReadOnly Property DocFolderDefaultRootName As String
        Get
            Dim sSetting As String = GetConfigurationSetting("DocFolderDefaultRootName")
            ' A blank or whitespace-only setting falls back to "Documents". The value returned is
            ' always trimmed, so " Docs " yields "Docs".
            If String.IsNullOrEmpty(sSetting.Trim) Then sSetting = "Documents"
            Return sSetting.Trim
        End Get
    End Property

    Public Shared ReadOnly Property UseDocFolders As Boolean
        Get
            ' The match is exact and case-sensitive, so only "True" enables folders; "true",
            ' "TRUE" or " True" all give False.
            Select Case GetConfigurationSetting("UseDocFolders")
                Case "True"
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

#End Region

#Region "Supporting Enums"

    'Enums
    Public Enum DocumentType
        ''' <summary>
        ''' Numbering starts at 1, so the members are 1, 2 and 3, and zero matches none of them.
        ''' </summary>
        Word = 1
        Excel
		Powerpoint
	End Enum

#End Region

#Region "Privileges"

	'Stored privilege bits
	Friend Shared msLastHandlerRetrieved As String = String.Empty 'Last user retrieved for, compare to see if same user - and therefore wether refreshing the globals is needed.
	''' <summary>
	''' Bit mask cached for the handler named in msLastHandlerRetrieved. It is reset to 0 whenever a
	''' different handler is looked up.
	''' </summary>
	Private Shared mnHandlerPrivileges As Int64 = 0 'Handler paramters

	''' <summary>
	''' Returns the cached mask while the logged-on handler is unchanged. Otherwise it runs the
	''' stored procedure for the current handler and caches BitWiseID from the first row, or 0 when
	''' no rows come back.
	''' </summary>
	Friend Shared ReadOnly Property HandlerPrivileges As Int64
		Get
			'Do we need to refresh the values?
			If msLastHandlerRetrieved = ComponentLogon.LogonHandler.sHandler Then
				'No
				Return mnHandlerPrivileges
			End If
			mnHandlerPrivileges = 0
			Dim cData As EvlavelData.KHData = Nothing
			Try
				' If construction fails, cData stays Nothing and the fill below throws inside its
				' own Try, leaving cDataSet Nothing.
				cData = New EvlavelData.KHData
			Catch
			End Try

			Dim cDataSet As DataSet = Nothing
			Dim pPara As OleDbParameter = Nothing
			pPara = New OleDbParameter("@HandlerCode", OleDbType.VarChar, 10)
			pPara.Value = ComponentLogon.LogonHandler.sHandler
			Dim oCollection As OleDbParameter() = {pPara}

			Try
				cDataSet = cData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetHandlerLogon]", oCollection, True)
			Catch
			End Try

			If cDataSet Is Nothing = False Then
				'Only a query that answered is kept, so a failed one is tried again on the next read.
				msLastHandlerRetrieved = ComponentLogon.LogonHandler.sHandler
				If cDataSet.Tables Is Nothing = False Then
					If cDataSet.Tables.Count > 0 Then
						If cDataSet.Tables(0).Rows Is Nothing = False Then
							If cDataSet.Tables(0).Rows.Count > 0 Then
								' Only the first row is read; any further rows are ignored.
								mnHandlerPrivileges = CLng(cDataSet.Tables(0).Rows(0)("BitWiseID"))
							End If
						End If
					End If
				End If
				Try
					cDataSet.Dispose()
				Catch
				End Try
				cDataSet = Nothing
			End If
			Return mnHandlerPrivileges
		End Get
	End Property
#End Region

End Class
	Public Class MatterItem
		Public Property Code As String
		Public Property Name As String
		Public Property Description As String
	End Class
