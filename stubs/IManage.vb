' Stand-in for the iManage integration (VelvatixEvlavelIntegration) and the iManage Work server: a folder
' store. The server value names the folder (a REST server's address without its "https://"), each
' database is a folder in it, and each document is kept there as <number>.<extension> beside
' <number>.profile, an XML element whose attributes are its profile. Class lists and system settings are
' read from the Evlavel database. The iManage REST sign-in (KHIManageIntegration) is not rebuilt: there is no
' authentication until a caller sets one.
Imports System.Data.OleDb

Namespace VelvatixEvlavelIntegration

    Public Class WorksiteAdapter
        Private msStore As String

        Public Property MaxRowsForSearch As Integer
        Public Property MaxRowsNonSearch As Integer

        Public Sub Connect(sServer As String)
            If sServer.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then sServer = sServer.Substring(8)
            If Not Directory.Exists(sServer) Then Throw New IOException("The iManage server " & sServer & " does not answer.")
            msStore = sServer
        End Sub

        ''' <summary>
        ''' The sign-in is not rebuilt: the account is taken as it is.
        ''' </summary>
        Public Sub Connect(sServer As String, sUser As String, sPassword As String)
            Connect(sServer)
        End Sub

        Public Sub Disconnect()
            msStore = Nothing
        End Sub

        ''' <summary>
        ''' Files a copy under the database's next number and returns that number; a missing file or
        ''' database throws.
        ''' </summary>
        Public Function ImportDocument(oInput As Domain.ImportDocumentInput) As String
            Dim sDatabase As String = Path.Combine(msStore, oInput.DatabaseName)
            Dim nNumber As Integer = Directory.GetFiles(sDatabase, "*.profile").Select(Function(sProfile) CInt(Path.GetFileNameWithoutExtension(sProfile))).DefaultIfEmpty().Max() + 1
            File.Copy(oInput.FilePath, Path.Combine(sDatabase, nNumber & Path.GetExtension(oInput.FilePath)))
            Dim oProfile As New XElement("Document",
                New XAttribute("FileModifyDate", File.GetLastWriteTime(oInput.FilePath)),
                New XAttribute("DestinationFolderPath", oInput.DestinationFolderPath),
                oInput.ProfileAttributes.Select(Function(oItem) New XAttribute(oItem.Key.ToString(), oItem.Value)))
            oProfile.Save(Path.Combine(sDatabase, nNumber & ".profile"))
            Return nNumber.ToString()
        End Function

        ''' <summary>
        ''' The database's documents whose profile holds the client as ExternalDocumentNumber and the
        ''' matter as ExternalVersionNumber, by number, at most MaxRowsForSearch of them.
        ''' </summary>
        Public Function SearchDocumentsByClientAndMatter(oInput As Domain.SearchDocumentsByClientAndMatterInput) As Domain.Documents
            Dim oFound = From sProfile In Directory.GetFiles(Path.Combine(msStore, oInput.Database), "*.profile")
                         Let oProfile = XElement.Load(sProfile)
                         Where oProfile.@ExternalDocumentNumber = oInput.ClientId AndAlso oProfile.@ExternalVersionNumber = oInput.MatterId
                         Let nId = CInt(Path.GetFileNameWithoutExtension(sProfile))
                         Order By nId
                         Select New Domain.Document(nId, oProfile)
            Return New Domain.Documents(oFound.Take(MaxRowsForSearch))
        End Function
    End Class

    Public Class CommonMethods
        Public Shared Function GetSystemSettings(sName As String) As String
            Dim oName As New OleDbParameter("@Name", OleDbType.VarChar, 50)
            oName.Value = sName
            Dim oRows As DataRowCollection = ReadRows("[dbo].[ky_NETGetSystemSetting]", oName)
            Return If(oRows.Count = 0, String.Empty, oRows(0)("Value").ToString())
        End Function

        Friend Shared Function ReadRows(sProcedure As String, ParamArray oParameters As OleDbParameter()) As DataRowCollection
            Using oData As New EvlavelData.KHData
                Return oData.FillDataSetWithoutTransaction(sProcedure, oParameters, True).Tables(0).Rows
            End Using
        End Function
    End Class

    Public Class cIManageClassFolder
        Public Property IManageClass As String

        Public Shared Function ListIManageClassFolders() As List(Of cIManageClassFolder)
            Return (From oRow As DataRow In CommonMethods.ReadRows("[dbo].[ky_NETSPListIManageClassFolders]")
                    Select New cIManageClassFolder With {.IManageClass = oRow("IManageClass").ToString()}).ToList()
        End Function
    End Class

    Public Class cIManageClassReference
        Public Property EvlavelClass As String
        Public Property IManageClass As String

        Public Shared Function ListIManageClassReferences() As List(Of cIManageClassReference)
            Return (From oRow As DataRow In CommonMethods.ReadRows("[dbo].[ky_NETSPListIManageClassReferences]")
                    Select New cIManageClassReference With {.EvlavelClass = oRow("EvlavelClass").ToString(), .IManageClass = oRow("IManageClass").ToString()}).ToList()
        End Function
    End Class

End Namespace

Namespace VelvatixEvlavelIntegration.Domain

    Public Enum ProfileAttribute
        Author
        Description
        DocumentClass
        DocumentType
        ExternalDocumentNumber
        ExternalVersionNumber
        [Operator]
    End Enum

    Public Class ProfileDataItems
        Inherits Dictionary(Of ProfileAttribute, String)
    End Class

    Public Class ImportDocumentInput
        Public Property DatabaseName As String
        Public Property FilePath As String
        Public Property ProfileAttributes As ProfileDataItems
        Public Property DestinationFolderPath As String
        Public Property ShowFileSaveDialog As Boolean
        Public Property WindowHandle As Integer
    End Class

    Public Class SearchDocumentsByClientAndMatterInput
        Public Property Database As String
        Public Property ClientId As String
        Public Property MatterId As String
    End Class

    Public Class Documents
        Inherits List(Of Document)

        Friend Sub New(oDocuments As IEnumerable(Of Document))
            MyBase.New(oDocuments)
        End Sub
    End Class

    ''' <summary>
    ''' A field that the profile does not hold is "".
    ''' </summary>
    Public Class Document
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Description As String
        Public ReadOnly Property FileModifyDate As Date
        Public ReadOnly Property TypeId As String
        Public ReadOnly Property ClassId As String
        Public ReadOnly Property Custom13 As String
        Public ReadOnly Property Custom14 As String
        Public ReadOnly Property Custom15 As String
        Public ReadOnly Property Custom21 As Date?

        Friend Sub New(nId As Integer, oProfile As XElement)
            Id = nId
            Description = If(oProfile.@Description, String.Empty)
            FileModifyDate = CType(oProfile.Attribute("FileModifyDate"), Date)
            TypeId = If(oProfile.@DocumentType, String.Empty)
            ClassId = If(oProfile.@DocumentClass, String.Empty)
            Custom13 = If(oProfile.@Custom13, String.Empty)
            Custom14 = If(oProfile.@Custom14, String.Empty)
            Custom15 = If(oProfile.@Custom15, String.Empty)
            Custom21 = CType(oProfile.Attribute("Custom21"), Date?)
        End Sub
    End Class

End Namespace

Namespace KHIManageIntegration
    Public Class cIM2Login
        Public Shared Property CurrentAuthentication As Object
    End Class

    Public Class cIM2WorkSpace
    End Class
End Namespace
