' Reads document-server integration settings and uses them to map matters, list a matter's
' documents as XML and import a tracked file. Settings come from stored procedures through
' GetDataSet and from CommonMethods.GetSystemSettings. They are cached in shared fields, where
' Nothing (or 0 for the integer flags) means not yet read, so the first property access runs the
' query. SetHandlerCode loads per-user credentials that ListIMDocs and StoreFile use when they
' connect; without it they connect with the server value alone. ListIMDocs and StoreFile each
' create a WorksiteAdapter, do one operation and disconnect, and almost every failure is caught
' and reported as an empty result.
Imports VelvatixEvlavelIntegration
Imports KHNetworkSecurity


Public Class IManageHandler
    ''' <summary>
    ''' Handler code whose credentials were last loaded; SetHandlerCode compares against it to skip
    ''' reloading for the same code.
    ''' </summary>
    Private Shared msHandlerCode As String

    ''' <summary>
    ''' Three-state cache for bIManageActive: 0 not yet queried, 1 active, 2 inactive or query
    ''' failed. Nothing shown resets it from 1 or 2.
    ''' </summary>
    Private Shared mnIManageActive As Integer = 0

    ''' <summary>
    ''' Nothing means the config row has not been read. ReadIManageConfig sets all three to
    ''' String.Empty before querying, so after one attempt they are never Nothing again and a failed
    ''' read is not retried.
    ''' </summary>
    Private Shared msIManageServer As String = Nothing
    Private Shared msIManageDatabase As String = Nothing
    Private Shared msIManageMapTo As String = Nothing

    ''' <summary>
    ''' Same three states as mnIManageActive: 0 undecided, 1 REST server, 2 not REST. ResetAPI sets
    ''' it back to 0.
    ''' </summary>
    Private Shared mnIsRESTAPI As Integer = 0

    ' Connected User Settings
    Private Shared msIManageUser As String = Nothing
    ''' <summary>
    ''' Holds the decrypted password as plain text for the life of the process once SetHandlerCode
    ''' has run.
    ''' </summary>
    Private Shared msIManagePassword As String = Nothing

    ' Default IM values
    Private Shared msDefaultIManageClass As String = Nothing
    ''' <summary>
    ''' Nothing until DefaultIManageFolder is first read; the class field above works the same way
    ''' for DefaultIManageClass.
    ''' </summary>
    Private Shared msDefaultIManageFolder As String = Nothing

    Public Shared Property IManageUser As String
        Get
            Return msIManageUser
        End Get
        Set(value As String)
            msIManageUser = value
        End Set
    End Property

    Public Shared Property IManagePassword As String
        Get
            Return msIManagePassword
        End Get
        Set(value As String)
            msIManagePassword = value
        End Set
    End Property

    ''' <summary>
    ''' Loads credentials for a handler with two Ky_NETGetUserSettings calls, one for
    ''' "IManageUserID" and one for "IManagePassword", decrypting the Value column of the first row
    ''' of each. A repeat call with the same non-empty code keeps the current credentials. A new
    ''' code blanks both first, so any failure leaves them empty rather than stale.
    ''' </summary>
    Public Shared Sub SetHandlerCode(sHandlerCode As String)
        ' An empty stored code never matches, so the first call always loads, even when it passes
        ' an empty code.
        If String.IsNullOrEmpty(msHandlerCode) = False AndAlso msHandlerCode = sHandlerCode Then
            Exit Sub
        End If

        ' Stored before querying, so a later call with the same code returns early even if the
        ' lookups below fail.
        msHandlerCode = sHandlerCode

        ' User specific IMANAGE account
        IManageUser = String.Empty
        IManagePassword = String.Empty

        Dim oDS As DataSet

        Dim sSQL As String = "[dbo].[Ky_NETGetUserSettings] '%01', '%02'"
        ' Single quotes are doubled so the code stays inside the quoted literal, e.g. O'Neil
        ' becomes O''Neil.
        sSQL = sSQL.Replace("%01", msHandlerCode.Replace("'", "''"))
        sSQL = sSQL.Replace("%02", "IManageUserID")

        oDS = Nothing
        Try
            ' If the user lookup throws, the method exits before the password lookup, so both
            ' values stay empty.
            oDS = GetDataSet(sSQL)
        Catch
            IManageUser = String.Empty
            Exit Sub
        End Try

        If oDS Is Nothing Then
            IManageUser = String.Empty
            Exit Sub
        End If

        If oDS.Tables.Count = 0 Then
            oDS.Dispose()
            oDS = Nothing
            IManageUser = String.Empty
            Exit Sub
        End If

        ' With no row the user stays String.Empty, which makes ListIMDocs and StoreFile use the
        ' server-only Connect overload.
        If oDS.Tables(0).Rows.Count > 0 Then
            ' User specific IManageUserID Setting
            IManageUser = Encryption.Decrypt(oDS.Tables(0).Rows(0)("Value").ToString())
        End If

        oDS.Dispose()
        oDS = Nothing

        ' Repeats the same pattern for the password setting; a failure here keeps the user already
        ' read but leaves the password empty.
        sSQL = "[dbo].[Ky_NETGetUserSettings] '%01', '%02'"
        sSQL = sSQL.Replace("%01", msHandlerCode.Replace("'", "''"))
        sSQL = sSQL.Replace("%02", "IManagePassword")

        Try
            oDS = GetDataSet(sSQL)
        Catch
            IManagePassword = String.Empty
            Exit Sub
        End Try

        If oDS Is Nothing Then
            IManagePassword = String.Empty
            Exit Sub
        End If

        If oDS.Tables.Count = 0 Then
            oDS.Dispose()
            oDS = Nothing
            IManagePassword = String.Empty
            Exit Sub
        End If

        If oDS.Tables(0).Rows.Count > 0 Then
            ' User specific IManagePassword Setting
            IManagePassword = Encryption.Decrypt(oDS.Tables(0).Rows(0)("Value").ToString())
        End If

        oDS.Dispose()
        oDS = Nothing
    End Sub

    ''' <summary>
    ''' Runs ky_NETSPCheckImanageActive once and caches the result. The flag is set to 2 before
    ''' querying, so a missing table or row, or an exception in the comparison, leaves the
    ''' integration inactive. Only an ACTIVE value equal to 1 in the first row sets it to 1.
    ''' </summary>
    Public Shared ReadOnly Property bIManageActive As Boolean
        Get
            If mnIManageActive = 0 Then
                mnIManageActive = 2

                Dim oDS As DataSet = Nothing
                Dim oRow As DataRow = Nothing
                Dim sSQL As String = "[dbo].[ky_NETSPCheckImanageActive]"

                Try
                    oDS = GetDataSet(sSQL)
                    oRow = oDS.Tables(0).Rows(0)
                Catch ex As Exception
                End Try

                Try
                    If Not (oRow Is Nothing) Then
                        ' The column value is compared with late binding; if the comparison
                        ' throws, the Catch leaves the flag at 2.
                        If oRow("ACTIVE") = 1 Then
                            mnIManageActive = 1
                        End If
                        oRow = Nothing
                    End If
                Catch ex As Exception
                End Try

                Try
                    If Not (oDS Is Nothing) Then
                        oDS.Dispose()
                        oDS = Nothing
                    End If
                Catch ex As Exception
                End Try
            End If

            If mnIManageActive = 1 Then
                Return True
            End If

            Return False
        End Get
    End Property

    Public Shared ReadOnly Property IManageServer As String
        Get
            ' The first access runs ReadIManageConfig, which fills server, database and map-to
            ' together, so the other two getters then return cached values.
            If msIManageServer Is Nothing Then ReadIManageConfig()
            Return msIManageServer
        End Get
    End Property

    Private Shared ReadOnly Property IManageDatabase As String
        Get
            If msIManageDatabase Is Nothing Then ReadIManageConfig()
            Return msIManageDatabase
        End Get
    End Property

    Private Shared ReadOnly Property IManageMapTo As String
        Get
            If msIManageMapTo Is Nothing Then ReadIManageConfig()
            Return msIManageMapTo
        End Get
    End Property

    ''' <summary>
    ''' Blanks the three fields first, so their getters never call this again and callers get ""
    ''' rather than Nothing. The config query runs only when bIManageActive is true. When inactive,
    ''' all three stay empty, and IsRestAPI then reports not REST.
    ''' </summary>
    Private Shared Sub ReadIManageConfig()

        msIManageServer = String.Empty
        msIManageDatabase = String.Empty
        msIManageMapTo = String.Empty

        If bIManageActive Then

            Dim oDS As DataSet = Nothing
            Dim oRow As DataRow = Nothing
            Dim sSQL As String = "[dbo].[ky_NETSPGetImanageCfg]"

            Try
                oDS = GetDataSet(sSQL)
                oRow = oDS.Tables(0).Rows(0)
            Catch ex As Exception
            End Try

            Try
                If Not (oRow Is Nothing) Then
                    ' Read first and assigned without ToString; if this conversion throws, the
                    ' Catch skips the next two lines and server and map-to stay empty.
                    msIManageDatabase = oRow("IManageDatabase")
                    msIManageServer = oRow("IManageInstance").ToString
                    msIManageMapTo = oRow("MatterField").ToString
                    oRow = Nothing
                End If
            Catch ex As Exception
            End Try

            Try
                If Not (oDS Is Nothing) Then
                    oDS.Dispose()
                    oDS = Nothing
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads system setting "IManageDefaultClass" once. A missing or empty value, or an exception,
    ''' falls back to "LEGAL". The result is cached in a shared field, so later changes to the
    ''' setting are not seen for the life of the process.
    ''' </summary>
    Public Shared ReadOnly Property DefaultIManageClass As String
        Get
            If msDefaultIManageClass IsNot Nothing Then Return msDefaultIManageClass
            Dim sDefaultIManageClass As String = String.Empty
            Try
                sDefaultIManageClass = CommonMethods.GetSystemSettings("IManageDefaultClass")
            Catch
            End Try
            If String.IsNullOrEmpty(sDefaultIManageClass) Then
                msDefaultIManageClass = "LEGAL"
            Else
                msDefaultIManageClass = sDefaultIManageClass
            End If
            Return msDefaultIManageClass
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as DefaultIManageClass, using setting "IManageDefaultFolder" and the fallback
    ''' "Documents\Legal".
    ''' </summary>
    Public Shared ReadOnly Property DefaultIManageFolder As String
        Get
            If msDefaultIManageFolder IsNot Nothing Then Return msDefaultIManageFolder
            Dim sIManageDefaultFolder As String = String.Empty
            Try
                sIManageDefaultFolder = CommonMethods.GetSystemSettings("IManageDefaultFolder")
            Catch
            End Try
            If String.IsNullOrEmpty(sIManageDefaultFolder) Then
                msDefaultIManageFolder = "Documents\Legal"
            Else
                msDefaultIManageFolder = sIManageDefaultFolder
            End If
            Return msDefaultIManageFolder
        End Get
    End Property

    Public Shared ReadOnly Property IsRestAPI As Boolean
        Get
            If mnIsRESTAPI = 1 Then
                Return True
            ElseIf mnIsRESTAPI = 2 Then
                Return False
            End If

            If Not bIManageActive() Then
                mnIsRESTAPI = 2
                Return False
            End If

            ' Reading IManageServer can trigger ReadIManageConfig; an empty server counts as not
            ' REST.
            If String.IsNullOrEmpty(IManageServer) Then
                mnIsRESTAPI = 2
                Return False
            End If

            ' RESTAPI compatibility
            If IManageServer.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                mnIsRESTAPI = 1
                Return True
            End If

            mnIsRESTAPI = 2
            Return False
        End Get
    End Property

    ''' <summary>
    ''' For a REST server this is true only while cIM2Login.CurrentAuthentication is set. For a
    ''' non-REST server it returns True without checking any connection.
    ''' </summary>
    Public Shared ReadOnly Property IManageConnected As Boolean
        Get
            If IsRestAPI Then
                If KHIManageIntegration.cIM2Login.CurrentAuthentication IsNot Nothing Then Return True
            Else
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Clears only the REST flag. The next IsRestAPI call works again from the cached active flag
    ''' and the cached server string.
    ''' </summary>
    Public Shared Sub ResetAPI()
        mnIsRESTAPI = 0
    End Sub

    ''' <summary>
    ''' Returns True without a lookup, and without touching sIManageMatter, when the integration is
    ''' inactive or not REST. Otherwise it runs ky_NETSPGetIManageMatterAndClientNumber for sMatter
    ''' and returns True, setting sIManageMatter, only when the first row's IManageMatter column is
    ''' non-empty. A failed query, no rows or a Nothing sMatter (its Replace throws inside the Try)
    ''' all give False with sIManageMatter empty.
    ''' </summary>
    Public Shared Function CheckImanageMatter(sMatter As String, ByRef sIManageMatter As String) As Boolean
        If bIManageActive = False Then
            ' OK matter does not need to exist in IManage, IMAnage integration is disabled
            Return True
        End If

        If IsRestAPI = False Then
            ' OK matter does not need to exist in IManage, API is not available
            Return True
        End If

        ' Cleared only after the early returns, so in those True cases the caller's value is left
        ' as passed.
        sIManageMatter = String.Empty

        Dim oDS As DataSet

        Dim sIManageClient As String = String.Empty
        Dim sFoundIManageMatter As String
        Dim sIManageMatterNumber As String = String.Empty
        Dim sSQL As String

        sFoundIManageMatter = String.Empty
        oDS = Nothing
        Try
            sSQL = "EXEC [dbo].[ky_NETSPGetIManageMatterAndClientNumber] '%01'"
            sSQL = sSQL.Replace("%01", sMatter.Replace("'", "''"))
            oDS = GetDataSet(sSQL)
        Catch
        End Try

        If oDS Is Nothing = False Then
            If oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
                sIManageClient = oDS.Tables(0).Rows(0)("IManageClient").ToString()
                sIManageMatterNumber = oDS.Tables(0).Rows(0)("IManageMatterNumber").ToString()
                sFoundIManageMatter = oDS.Tables(0).Rows(0)("IManageMatter").ToString()
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        If String.IsNullOrEmpty(sFoundIManageMatter) Then
            'OK - Looked for IManage Matter mapping but not found
            Return False
        End If

        sIManageMatter = sFoundIManageMatter
        Return True
    End Function

    Private Shared Sub CheckSelectedWorkspace(sEvlavelMatter As String, oWorkspace As KHIManageIntegration.cIM2WorkSpace)
    End Sub

    ''' <summary>
    ''' Always returns a document with an IMDocs root holding one Doc element per document found. It
    ''' returns the bare root when sIMMatter is empty or when creating the adapter, connecting,
    ''' building the search input or searching fails. sIMMatter is expected as client and matter
    ''' joined by a dot.
    ''' </summary>
    Public Shared Function ListIMDocs(sMatter As String, sIMMatter As String) As Xml.XmlDocument

        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlRoot As Xml.XmlElement
        oXmlRoot = oXmlDoc.CreateElement("IMDocs")
        oXmlDoc.AppendChild(oXmlRoot)

        ' In Visual Basic, Nothing = "" is True, so a Nothing matter also returns the empty
        ' document.
        If (sIMMatter = "") Then
            Return oXmlDoc
        End If

        Dim sIMClient As String = ""
        Dim sIMMatterNum As String = ""

        sIMClient = sIMMatter
        Try
            ' Splits at the first dot: "12.34.56" gives client "12" and matter "34.56". With no
            ' dot, Substring(0, -1) throws, so the client stays the whole string and the matter
            ' number stays "".
            sIMClient = sIMMatter.Substring(0, sIMMatter.IndexOf("."))
            sIMMatterNum = sIMMatter.Substring(sIMMatter.IndexOf(".") + 1)
        Catch ex As Exception
        End Try

        Dim oWorksiteAdapter As WorksiteAdapter = Nothing

        Dim sDescription As String
        Dim sEmailFrom As String
        Dim sEmailTo As String
        Dim sDateSent As String
        Dim sDocumentDate As String

        Try
            oWorksiteAdapter = New WorksiteAdapter
        Catch
        End Try

        If oWorksiteAdapter Is Nothing Then
            Return oXmlDoc
        End If

        Try
            ' An empty user selects the server-only Connect overload; otherwise the credentials
            ' from SetHandlerCode are passed.
            If String.IsNullOrEmpty(IManageUser) Then
                oWorksiteAdapter.Connect(IManageServer)
            Else
                oWorksiteAdapter.Connect(IManageServer, IManageUser, IManagePassword)
            End If
            ' Both row limits are raised to 9999 before the search.
            oWorksiteAdapter.MaxRowsForSearch = 9999
            oWorksiteAdapter.MaxRowsNonSearch = 9999
        Catch
            oWorksiteAdapter = Nothing
            Return oXmlDoc
        End Try

        Dim oSDBC As Domain.SearchDocumentsByClientAndMatterInput

        Try
            oSDBC = New Domain.SearchDocumentsByClientAndMatterInput
            oSDBC.Database = IManageDatabase
            oSDBC.MatterId = sIMMatterNum
            oSDBC.ClientId = sIMClient
        Catch ex As Exception
            oSDBC = Nothing
            Try
                oWorksiteAdapter.Disconnect()
            Catch
            End Try
            oWorksiteAdapter = Nothing
            Return oXmlDoc
        End Try

        Dim oDocuments As Domain.Documents

        Try
            oDocuments = oWorksiteAdapter.SearchDocumentsByClientAndMatter(oSDBC)
        Catch ex As Exception
            oSDBC = Nothing
            Try
                oWorksiteAdapter.Disconnect()
            Catch
            End Try
            oWorksiteAdapter = Nothing
            Return oXmlDoc
        End Try

        ' The adapter is disconnected before the results are walked, so the loop reads only the
        ' returned Documents collection.
        oSDBC = Nothing

        Try
            oWorksiteAdapter.Disconnect()
        Catch
        End Try
        oWorksiteAdapter = Nothing

        Dim nIndex As Integer

        ' Each document has its own Try, so one that throws is skipped. The Doc element is
        ' appended before its attributes are set, so a failure after that point leaves a partly
        ' filled element in the output.
        For nIndex = 0 To oDocuments.Count - 1
            Try
                Dim oDoc As Domain.Document = oDocuments(nIndex)
                sDescription = ""
                sEmailFrom = ""
                sEmailTo = ""
                sDateSent = ""
                sDocumentDate = ""

                Try
                    sDescription = oDoc.Description.ToString()
                Catch ex As Exception
                End Try
                Try
                    ' Dates are written as "yyyyMMdd HH:mm:ss", a sortable string with 24-hour
                    ' time; if formatting fails the DocumentDate attribute is left out.
                    sDocumentDate = Format(oDoc.FileModifyDate, "yyyyMMdd HH:mm:ss")
                Catch ex As Exception
                End Try
                Try
                    sEmailFrom = ""
                    sEmailTo = ""
                    sDateSent = ""
                    ' Email fields are filled only for TypeId MIME with ClassId E-MAIL, compared
                    ' after ToUpper. Custom13 is the sender. Custom14 and Custom15 are joined with
                    ' "; ", so "a" and "b" give "a; b" and only "b" gives "b". Blank results
                    ' become "[undisclosed]". Other documents still get EmailFrom and EmailTo
                    ' attributes, set to "".
                    If oDoc.TypeId.ToString().ToUpper() = "MIME" AndAlso oDoc.ClassId.ToString().ToUpper() = "E-MAIL" Then
                        sEmailFrom = oDoc.Custom13.ToString()

                        If Not String.IsNullOrEmpty(oDoc.Custom14.ToString()) Then
                            sEmailTo = oDoc.Custom14.ToString()
                        Else
                            sEmailTo = ""
                        End If
                        If String.IsNullOrEmpty(sEmailTo) Then sEmailTo = ""
                        Try
                            If String.IsNullOrEmpty(oDoc.Custom15) = False Then
                                If (sEmailTo <> "") Then sEmailTo += "; "
                                sEmailTo += oDoc.Custom15
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            ' If Custom21 has no value, the exception is swallowed, sDateSent
                            ' stays "" and no EmailSent attribute is written.
                            sDateSent = Format(oDoc.Custom21.Value, "yyyyMMdd HH:mm:ss")
                        Catch ex As Exception
                        End Try
                        If sEmailFrom.Trim = "" Then sEmailFrom = "[undisclosed]"
                        If sEmailTo.Trim = "" Then sEmailTo = "[undisclosed]"
                    End If
                Catch ex As Exception
                End Try

                Dim oXmlNode As Xml.XmlElement
                Dim oXmlProperty As Xml.XmlAttribute
                oXmlNode = oXmlDoc.CreateElement("Doc")
                oXmlRoot.AppendChild(oXmlNode)

                oXmlProperty = oXmlDoc.CreateAttribute("DocId")
                oXmlProperty.Value = oDoc.Id.ToString()
                oXmlNode.Attributes.Append(oXmlProperty)

                oXmlProperty = oXmlDoc.CreateAttribute("Description")
                oXmlProperty.Value = sDescription
                oXmlNode.Attributes.Append(oXmlProperty)

                oXmlProperty = oXmlDoc.CreateAttribute("ClassId")
                oXmlProperty.Value = oDoc.ClassId.ToString().ToUpper()
                oXmlNode.Attributes.Append(oXmlProperty)

                oXmlProperty = oXmlDoc.CreateAttribute("TypeId")
                oXmlProperty.Value = oDoc.TypeId
                oXmlNode.Attributes.Append(oXmlProperty)

                oXmlProperty = oXmlDoc.CreateAttribute("EmailFrom")
                oXmlProperty.Value = sEmailFrom
                oXmlNode.Attributes.Append(oXmlProperty)

                oXmlProperty = oXmlDoc.CreateAttribute("EmailTo")
                oXmlProperty.Value = sEmailTo
                oXmlNode.Attributes.Append(oXmlProperty)

                ' EmailSent and DocumentDate appear only when formatting produced a value; the
                ' other six attributes are always written.
                If Not sDateSent = "" Then
                    oXmlProperty = oXmlDoc.CreateAttribute("EmailSent")
                    oXmlProperty.Value = sDateSent
                    oXmlNode.Attributes.Append(oXmlProperty)
                End If

                If Not sDocumentDate = "" Then
                    oXmlProperty = oXmlDoc.CreateAttribute("DocumentDate")
                    oXmlProperty.Value = sDocumentDate
                    oXmlNode.Attributes.Append(oXmlProperty)
                End If
            Catch ex As Exception
            End Try
        Next

        Return oXmlDoc
    End Function

    ''' <summary>
    ''' Imports the file behind a tracking reference and returns its document id, or "" on any
    ''' failure. Row data comes from ky_NETSPIMGetDocInfo. A row that already has an IMDocID returns
    ''' that id with no import. Otherwise the file is copied to a work folder, profiled and
    ''' imported, and the new id is saved with ky_NETSPStoreIMTrackRef, so a later call for the same
    ''' reference takes the early return.
    ''' </summary>
    Public Shared Function StoreFile(sTrackReference As String) As String
        Dim oDs As DataSet
        Dim oDr As DataRow

        oDs = Nothing
        oDr = Nothing

        Dim sWorkFolder As String = ""
        Try
            ' The work folder is created even when the method returns early; if creation throws,
            ' sWorkFolder stays "".
            sWorkFolder = CreateATempFolder()
        Catch ex As Exception
        End Try

        Dim sSQL As String

        Dim sDocumentPath As String
        Dim sIMatter As String
        Dim sIMDocId As String = ""
        Dim sDocumentName As String
        Dim sDocClass As String
        Dim sIMClass As String = DefaultIManageClass
        Dim sIMFolder As String = DefaultIManageFolder

        sDocumentPath = ""
        sIMatter = ""
        sIMDocId = ""
        sDocumentName = ""
        sDocClass = ""
        ' All locals are blanked here; class and folder get defaults back only through the
        ' empty-value checks after the lookup.
        sIMClass = ""
        sIMFolder = ""

        ' With an empty reference nothing is read, sDocumentPath stays "", and the method returns
        ' "" at the path check below.
        If Not sTrackReference = "" Then
            Try
                Dim sDescription As String = ""

                oDs = Nothing
                oDr = Nothing
                Try
                    sSQL = "EXEC [dbo].[ky_NETSPIMGetDocInfo] '%01'"
                    sSQL = sSQL.Replace("%01", sTrackReference.Replace("'", "''"))
                    oDs = GetDataSet(sSQL)
                    oDr = oDs.Tables(0).Rows(0)
                Catch ex As Exception
                End Try

                Try
                    If Not (oDr Is Nothing) Then
                        sDescription = "Reading FilePath"
                        sDocumentPath = oDr("FilePath").ToString()
                        sDescription = "Reading IMatter"
                        sIMatter = oDr("IMatter").ToString()
                        sDescription = "Reading IMDocID"
                        sIMDocId = oDr("IMDocID").ToString()
                        sDescription = "Reading Document"
                        sDocumentName = oDr("Document").ToString()
                        sDescription = "Reading DOCCLASS"
                        sDocClass = oDr("DOCCLASS").ToString()
                        sDescription = "Reading IMClass"
                        sIMClass = oDr("IMCLASS").ToString()
                        sDescription = "Reading IMLOCATION"
                        sIMFolder = oDr("IMLOCATION").ToString()

                        oDr = Nothing
                    End If
                Catch ex As Exception
                End Try
                ' An empty class or location takes the default class and folder.
                If sIMClass = "" Then sIMClass = DefaultIManageClass
                If sIMFolder = "" Then sIMFolder = DefaultIManageFolder
                Try
                    If Not (oDs Is Nothing) Then
                        oDs.Dispose()
                        oDs = Nothing
                    End If
                Catch ex As Exception
                End Try

                Dim bFileExists As Boolean = False
                If String.IsNullOrEmpty(sDocumentPath) = False Then
                    Try
                        ' Existence is checked on the original path; a missing or unreadable file
                        ' returns "".
                        bFileExists = NetworkSecurity.FileExists(sDocumentPath)
                    Catch ex As Exception
                    End Try
                End If
                If bFileExists = False Then
                    Return ""
                End If
            Catch ex As Exception
                If Not (oDr Is Nothing) Then
                    oDr = Nothing
                End If
                If Not (oDs Is Nothing) Then
                    Try
                        oDs.Dispose()
                    Catch
                    End Try
                    oDs = Nothing
                End If
                Return ""
            End Try
        End If

        ' An id already on record wins: it is returned once the file is found, and nothing is
        ' copied or imported.
        If Not sIMDocId = "" Then Return sIMDocId

        If sDocumentPath = "" Then Return ""
        If String.IsNullOrEmpty(sIMatter) Then Return ""
        ' The matter must contain a dot so it can be split into client and matter number later,
        ' and a document class must be present.
        If sIMatter.IndexOf(".") < 0 Then Return String.Empty

        If sDocClass = "" Then Return ""

        ' Only a path containing a backslash is copied; the copy keeps the file name, e.g.
        ' "C:\Files\Letter.docx" becomes the work folder plus "\Letter.docx". A path without a
        ' backslash is imported from where it is.
        If sDocumentPath.LastIndexOf("\") >= 0 Then

            Dim nIndex As Integer = 0
            ' Up to 10 failed copies are allowed, 500 ms apart, which is about 5 seconds of
            ' waiting. A copy that throws or leaves no file counts as an attempt.
            While nIndex < 10
                Try
                    NetworkSecurity.FileCopy(sDocumentPath, sWorkFolder & "\" & sDocumentPath.Substring(sDocumentPath.LastIndexOf("\") + 1), True)
                    If NetworkSecurity.FileExists(sWorkFolder & "\" & sDocumentPath.Substring(sDocumentPath.LastIndexOf("\") + 1)) Then Exit While
                Catch ex As Exception
                End Try
                nIndex = nIndex + 1
                Threading.Thread.Sleep(500)
            End While

            ' The existence check is repeated after the loop, so running out of attempts returns
            ' "".
            If Not NetworkSecurity.FileExists(sWorkFolder & "\" & sDocumentPath.Substring(sDocumentPath.LastIndexOf("\") + 1)) Then Return ""

            ' From here on the import reads the temporary copy, not the tracked original.
            sDocumentPath = sWorkFolder & "\" & sDocumentPath.Substring(sDocumentPath.LastIndexOf("\") + 1)
        End If

        ' With no stored name, the description is the file name without folders or extension.
        ' "C:\Work\Letter.final.docx" is cut at the last dot to "C:\Work\Letter.final", then after
        ' the last backslash to "Letter.final". With no dot, Substring(0, -1) throws and the whole
        ' path is used before the folders are stripped.
        Dim sDesc As String = sDocumentName
        If sDesc = "" Then
            Try
                sDesc = sDocumentPath.Substring(0, sDocumentPath.LastIndexOf("."))
            Catch ex As Exception
                sDesc = sDocumentPath
            End Try
            Try
                sDesc = sDesc.Substring(sDesc.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
        End If

        ' Check that the class exists in IManage
        Dim sValidIMClass As String = sIMClass

        Dim bClassExists As Boolean = False
        Dim sIMFolderClass As String = String.Empty
        ' The class from the row is kept only if some class folder has an IManageClass equal to it
        ' under =.
        For Each oIMFolder As cIManageClassFolder In cIManageClassFolder.ListIManageClassFolders()
            If oIMFolder.IManageClass = sValidIMClass Then
                bClassExists = True
                Exit For
            End If
        Next
        If bClassExists = False Then
            ' The loop does not exit, so the last reference with an empty EvlavelClass decides
            ' the class. If no reference has an empty EvlavelClass, "DOC" is used.
            For Each oReference As cIManageClassReference In cIManageClassReference.ListIManageClassReferences
                If oReference.EvlavelClass = String.Empty Then
                    sValidIMClass = oReference.IManageClass
                    bClassExists = True
                End If
            Next
        End If

        If bClassExists = False Then
            sValidIMClass = "DOC"
        End If

        ' Author and Operator are both the process's Windows user name, not the connection user
        ' from SetHandlerCode.
        Dim sIMUser As String = Environment.UserName

        ' This is the IMANAGE file type not evlavel
        Dim sFileType As String = ""
        Try
            ' With no dot, LastIndexOf gives -1 and the whole path is taken, which GetProfileType
            ' maps to "".
            sFileType = sDocumentPath.Substring(sDocumentPath.LastIndexOf(".") + 1).ToLower()
        Catch
            sFileType = ""
        End Try

        ' For example ".DOCX" becomes "docx" after ToLower and maps to "WORDX".
        Dim sDocProfileType As String = GetProfileType(sFileType)

        Dim sIMMatterNum As String = ""
        Try
            ' Splits at the last dot, unlike ListIMDocs: "12.34.56" gives client "12.34" and
            ' matter number "56". The dot check above means neither Substring throws here.
            sIMMatterNum = sIMatter.Substring(sIMatter.LastIndexOf(".") + 1)
        Catch ex As Exception
            sIMMatterNum = ""
        End Try

        Dim sIMClient As String = ""
        Try
            sIMClient = sIMatter.Substring(0, sIMatter.LastIndexOf("."))
        Catch ex As Exception
            sIMClient = sIMatter
        End Try

        Dim oWorksiteAdapter As WorksiteAdapter = Nothing
        Try
            oWorksiteAdapter = New WorksiteAdapter()
        Catch
        End Try

        If oWorksiteAdapter Is Nothing Then
            Return ""
        End If

        Try
            If String.IsNullOrEmpty(IManageUser) Then
                oWorksiteAdapter.Connect(IManageServer)
            Else
                oWorksiteAdapter.Connect(IManageServer, IManageUser, IManagePassword)
            End If
        Catch
            oWorksiteAdapter = Nothing
            Return ""
        End Try

        Dim fileProfile As Domain.ProfileDataItems

        fileProfile = Nothing
        Try
            fileProfile = New Domain.ProfileDataItems
        Catch ex As Exception
            oWorksiteAdapter.Disconnect()
            oWorksiteAdapter = Nothing
            Return ""
        End Try

        If fileProfile Is Nothing Then
            oWorksiteAdapter.Disconnect()
            oWorksiteAdapter = Nothing
            Return ""
        End If

        Try
            fileProfile.Add(Domain.ProfileAttribute.DocumentType, sDocProfileType)
            fileProfile.Add(Domain.ProfileAttribute.DocumentClass, sValidIMClass)
            fileProfile.Add(Domain.ProfileAttribute.Author, sIMUser)
            fileProfile.Add(Domain.ProfileAttribute.Operator, sIMUser)
        Catch ex As Exception
            fileProfile = Nothing
            oWorksiteAdapter.Disconnect()
            oWorksiteAdapter = Nothing
            Return ""
        End Try

        Try
            fileProfile.Add(Domain.ProfileAttribute.Description, sDesc)
            ' The client part and matter number are stored in the profile attributes named on
            ' these two lines.
            fileProfile.Add(Domain.ProfileAttribute.ExternalDocumentNumber, sIMClient)
            fileProfile.Add(Domain.ProfileAttribute.ExternalVersionNumber, sIMMatterNum)
        Catch ex As Exception
            fileProfile = Nothing
            oWorksiteAdapter.Disconnect()
            oWorksiteAdapter = Nothing
            Return ""
        End Try

        Dim importDocument As Domain.ImportDocumentInput

        importDocument = Nothing
        Try
            importDocument = New Domain.ImportDocumentInput
        Catch ex As Exception
            fileProfile = Nothing
            oWorksiteAdapter.Disconnect()
            oWorksiteAdapter = Nothing
            Return ""
        End Try

        If importDocument Is Nothing Then
            fileProfile = Nothing
            oWorksiteAdapter.Disconnect()
            oWorksiteAdapter = Nothing
            Return ""
        End If

        Try
            ' Reading IManageDatabase can run ReadIManageConfig if the config was not loaded yet.
            importDocument.DatabaseName = IManageDatabase
            importDocument.FilePath = sDocumentPath
            importDocument.ProfileAttributes = fileProfile
            ' Used to be    = "Documents\\Legal"
            importDocument.DestinationFolderPath = sIMFolder
        Catch ex As Exception
            importDocument = Nothing
            fileProfile = Nothing
            oWorksiteAdapter.Disconnect()
            oWorksiteAdapter = Nothing
            Return ""
        End Try

        Dim sDocId As String = ""

        Try
            ' The first import runs without a dialog; any exception leaves sDocId "" and leads to
            ' the retry below.
            sDocId = oWorksiteAdapter.ImportDocument(importDocument)
        Catch
        End Try

        ' Need a userid/password here for a successful logon. 
        ' after close the URL is revewoked so the file is locked in iManage. The deletion of the file fails. 
        ' the occassions object count loses track of these objects and those started are purged 
        ' so keep track of the number started and shot down activex applications when the count is exceeded  

        If sDocId = "" Then
            ' The retry sets ShowFileSaveDialog with WindowHandle 0. If this attempt throws, the
            ' method disconnects and returns "".
            importDocument.ShowFileSaveDialog = True
            importDocument.WindowHandle = 0

            Try
                sDocId = oWorksiteAdapter.ImportDocument(importDocument)
            Catch ex As Exception
                sDocId = "Import failed." & ex.ToString & ": " & ex.Message

                importDocument = Nothing
                fileProfile = Nothing

                oWorksiteAdapter.Disconnect()
                oWorksiteAdapter = Nothing

                Return ""
            End Try
        End If

        importDocument = Nothing
        fileProfile = Nothing

        oWorksiteAdapter.Disconnect()
        oWorksiteAdapter = Nothing

        If sDocId = "" Then Return ""

        If Not sTrackReference = "" Then
            sSQL = "EXEC [dbo].[ky_NETSPStoreIMTrackRef] '%01', '%02'"
            sSQL = sSQL.Replace("%01", sTrackReference.Replace("'", "''"))
            sSQL = sSQL.Replace("%02", sDocId.Replace("'", "''"))
            ' Saves the new id against the reference, so the next call with this reference returns
            ' it without importing again.
            ExecuteQueryStayConnected(sSQL)
        End If

        Return sDocId

    End Function

    ''' <summary>
    ''' Maps a lowercase extension without its dot to a profile type code. The match is exact, so
    ''' callers lowercase first. Any unlisted value, including "" or a whole path when the file had
    ''' no dot, returns "".
    ''' </summary>
    Private Shared Function GetProfileType(sExtension As String) As String

        Dim sAns As String = ""

        Select Case sExtension
            Case "doc", "rtf"
                sAns = "WORD"
            Case "docx"
                sAns = "WORDX"
            Case "dot", "dotx"
                sAns = "WORDXT"
            Case "txt"
                sAns = "ANSI"
            Case "pdf"
                sAns = "ACROBAT"
            Case "gif"
                sAns = "GIF"
            Case "xls", "csv"
                sAns = "EXCEL"
            Case "xlsx"
                sAns = "EXCELX"
            Case "html", "htm"
                sAns = "HTML"
            Case "ppt"
                sAns = "PPT"
            Case "pptx"
                sAns = "PPTX"
            Case "jpg", "jpeg"
                sAns = "JPEG"
            Case "pub"
                sAns = "PUB"
            Case "vsd"
                sAns = "VISIO"
            Case "tif", "tiff"
                sAns = "TIFF"
            Case "bmp"
                sAns = "BMP"
            Case "xml"
                sAns = "XML"
            Case "wmf"
                sAns = "WMF"
            Case "msg"
                sAns = "MIME"
            Case "png"
                sAns = "PNG"
        End Select

        Return sAns

    End Function

    ''' <summary>
    ''' Builds the temp path plus "IMHandlerWrk\yyyyMMdd\HHmmss" and returns it. It first deletes,
    ''' with their contents, all subfolders of IMHandlerWrk not named for today. Two calls within
    ''' the same second share one folder. A failure inside the Try returns the temp path itself.
    ''' Creating IMHandlerWrk happens outside the Try, so that failure reaches the caller.
    ''' </summary>
    Private Shared Function CreateATempFolder() As String
        Dim sFolder As String
        Dim sDate As String
        Dim sDateFolders As String()
        Dim sAns As String = ""

        sDate = Date.Today.ToString("yyyyMMdd")
        sFolder = DateTime.Now.ToString("HHmmss")

        If Not NetworkSecurity.DirectoryExists(System.IO.Path.GetTempPath() + "IMHandlerWrk") Then
            NetworkSecurity.DirectoryCreate(System.IO.Path.GetTempPath() + "IMHandlerWrk")
        End If

        Try
            'Only want to retain the current day files. Remove existing date folders
            If NetworkSecurity.DirectoryGetDirectories(System.IO.Path.GetTempPath() + "IMHandlerWrk").Length > 0 Then
                sDateFolders = NetworkSecurity.DirectoryGetDirectories(System.IO.Path.GetTempPath() + "IMHandlerWrk")

                For Each sDateFolder As String In sDateFolders
                    ' The folder name after the last backslash is compared with today's
                    ' "yyyyMMdd"; any other name, dated or not, is deleted, and a failed delete is
                    ' skipped.
                    Dim sDirDate As String = sDateFolder.Substring(sDateFolder.LastIndexOf("\") + 1)
                    ' Delete all folders not in current date
                    If sDirDate <> sDate Then
                        Try
                            If NetworkSecurity.DirectoryExists(sDateFolder) Then
                                NetworkSecurity.DirectoryDelete(sDateFolder, True)
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If

            If Not NetworkSecurity.DirectoryExists(System.IO.Path.GetTempPath & "IMHandlerWrk\" & sDate) Then
                NetworkSecurity.DirectoryCreate(System.IO.Path.GetTempPath & "IMHandlerWrk\" & sDate)
            End If

            If Not NetworkSecurity.DirectoryExists(System.IO.Path.GetTempPath & "IMHandlerWrk\" & sDate & "\" & sFolder) Then NetworkSecurity.DirectoryCreate(System.IO.Path.GetTempPath & "IMHandlerWrk\" & sDate & "\" & sFolder)

            sAns = System.IO.Path.GetTempPath & "IMHandlerWrk\" & sDate & "\" & sFolder

        Catch ex As Exception

        End Try

        ' Any failure above leaves sAns empty, so the shared temp folder is used as the work
        ' folder.
        If sAns = "" Then sAns = System.IO.Path.GetTempPath

        Return sAns

    End Function


End Class
