' Lets the user pick a case (matter) and then one of its documents, and returns that document
' through SelectedDocument with DialogResult True. The constructor fills a code-width hint and a
' recent-matters list from two stored procedures. Choosing a matter from the list, by double-click
' or through the advanced search copies its code, name and description into three fields and
' enables the documents tab. Opening that tab can set up a folder tree, then short ApplicationIdle
' dispatcher timers debounce listing documents for the selected folder and search text. Pin
' states, window bounds and splitter weights are kept as strings in a registry subkey that
' GetWindowRegistryKey opens, read on first activation and rewritten on size, pin and drag
' changes.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input

Friend Class DocumentSelectorWindow

    ''' <summary>
    ''' The % type character makes the return value and every parameter a 32-bit Integer, so the
    ''' window handle is narrowed with CInt before each call.
    ''' </summary>
    Private Declare Function GetWindowLong% Lib "user32.dll" Alias "GetWindowLongA" (ByVal hWnd%, ByVal nIndex%)
    Private Declare Function SetWindowLong% Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd%, ByVal nIndex%, ByVal dwNewLong%)

    ''' <summary>
    ''' Style bits for the value read and written at the GWL_STYLE index through GetWindowLong and
    ''' SetWindowLong.
    ''' </summary>
    Private Const WS_MAXIMIZEBOX = &H10000
    Private Const WS_MINIMIZEBOX = &H20000
    Private Const WS_SYSMENU = &H80000
    Private Const GWL_STYLE = -16

    Private msSelectedMatter As String = String.Empty
    Private msSelectedClientName As String = String.Empty
    Private msSelectedDescription As String = String.Empty
    ''' <summary>
    ''' One-shot timer that reloads the folder tree once the documents tab has been prepared; each
    ''' PrepareDocumentsTab discards the previous one before creating its own.
    ''' </summary>
    Private dtReloadDocFolder As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Passed on every listing to DocumentListItem.GetDocumentList; the code shown only reads it,
    ''' so it must be set from outside before documents are listed.
    ''' </summary>
    Private _DoListDocumentType As DocumentListItem.ListDocumentType
    Public Property DoListDocumentType() As DocumentListItem.ListDocumentType
        Get
            Return _DoListDocumentType
        End Get
        Set(ByVal value As DocumentListItem.ListDocumentType)
            _DoListDocumentType = value
        End Set
    End Property

    ''' <summary>
    ''' Set only when a document row is double-clicked, just before the window closes with
    ''' DialogResult True; otherwise it stays Nothing.
    ''' </summary>
    Private _SelectedDocument As DocumentListItem = Nothing
    Public Property SelectedDocument() As DocumentListItem
        Get
            Return _SelectedDocument
        End Get
        Set(ByVal value As DocumentListItem)
            _SelectedDocument = value
        End Set
    End Property

    ''' <summary>
    ''' Debounce timer for listing documents; every restart throws away the pending one, so a burst
    ''' of changes leads to a single listing 200 ms after the last.
    ''' </summary>
    Private WithEvents dtSearchDocuments As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Loaded from the registry on first activation and flipped by ToggleDocFolderPin; it decides
    ''' whether the folder tree stays open after the mouse leaves it.
    ''' </summary>
    Private mbDocFoldersPinned As Boolean = False
    Private mbActivated As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        tiCases.Header = tiCases.Header.ToString.Replace("Case", KHWPFMatSearch.Globals.CaseLabel)
        tbSelectedCaseLabel.Text = KHWPFMatSearch.Globals.CaseLabel & ":"

        ' If the data object cannot be built, everything below is skipped, so the code-width text
        ' keeps its designer value and the recent list stays unbound.
        Dim oData As EvlavelData.KHData = Nothing
        Try
            oData = New EvlavelData.KHData
        Catch
        End Try

        If oData IsNot Nothing Then

            ' Fallback widths used when the width query is skipped or returns nothing, giving
            ' "WWWWWW/0000" in tbCodeWidth.
            Dim sMatterCode As String = "WWWWWW"
            Dim sMatterNumber As String = "0000"

            Dim oParamHandler As System.Data.OleDb.OleDbParameter = Nothing
            Try

                oParamHandler = New System.Data.OleDb.OleDbParameter("@LoginHandlerCode", OleDb.OleDbType.VarChar, 10)

                ' The parameter is kept only for a non-empty logged-on handler; otherwise oParams
                ' stays Nothing and the width query below is not run.
                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    oParamHandler.Value = ComponentLogon.LogonHandler.sHandler
                Else
                    oParamHandler = Nothing
                End If

            Catch
                oParamHandler = Nothing
            End Try

            Dim oParams As System.Data.OleDb.OleDbParameter() = Nothing

            If oParamHandler IsNot Nothing Then
                oParams = New System.Data.OleDb.OleDbParameter() {oParamHandler}
            End If

            If oParams IsNot Nothing Then


                Dim oMatMaxDS As System.Data.DataSet = Nothing

                Try

                    oMatMaxDS = oData.FillDataSet("[dbo].[ky_NETWizFetchMatterWizardData]", oParams, True)

                Catch ex As Exception

                End Try

                If oMatMaxDS IsNot Nothing Then

                    If Not oMatMaxDS.Tables Is Nothing Then
                        ' The width query must return at least 11 result sets, since table 9 holds
                        ' MaxCLCode and table 10 holds MaxMatNum, each read from its first row.
                        If oMatMaxDS.Tables.Count > 10 Then

                            If Not oMatMaxDS.Tables(9).Rows Is Nothing Then
                                If oMatMaxDS.Tables(9).Rows.Count > 0 Then
                                    ' The stored count cuts a run of W's to length, e.g. MaxCLCode
                                    ' 8 gives "WWWWWWWW"; Substring throws for a count outside 0
                                    ' to 10.
                                    sMatterCode = "WWWWWWWWWW".Substring(0, CInt(oMatMaxDS.Tables(9).Rows(0).Item("MaxCLCode")))

                                End If
                            End If

                            If Not oMatMaxDS.Tables(10).Rows Is Nothing Then
                                If oMatMaxDS.Tables(10).Rows.Count > 0 Then
                                    ' Same cut on zeros, e.g. MaxMatNum 5 gives "00000".
                                    sMatterNumber = "0000000000".Substring(0, CInt(oMatMaxDS.Tables(10).Rows(0).Item("MaxMatNum")))

                                End If
                            End If

                        End If
                    End If

                    Try
                        oMatMaxDS.Dispose()
                    Catch
                    End Try
                    oMatMaxDS = Nothing

                End If
            End If

            ' With the examples above this shows "WWWWWWWW/00000".
            tbCodeWidth.Text = sMatterCode & "/" & sMatterNumber

            Dim oRecentMatters As New List(Of MatterItem)

            Try


                'POPULATE MATTER SEARCH ACTION START
                Dim sXMLFilter As String = "<search closed=""N"" orderby="""" order=""ASC"" howmany=""500"" handler=""" & ComponentLogon.LogonHandler.sHandler.ToString.Replace("'", "''") & """ which=""2"" search="""" departmentfilter="""" worktypefilter="""" filecolourfilter="""" />"

                Dim oParam As OleDb.OleDbParameter

                ' The XML filter above doubles single quotes in the handler and asks for at most
                ' 500 rows not marked closed; it is sent as one VarWChar parameter with size -1 so
                ' its length is not capped. A Nothing handler makes ToString throw, which the
                ' outer Catch swallows, leaving the recent list empty.
                oParam = New OleDb.OleDbParameter("@Search", OleDb.OleDbType.VarWChar, -1)
                oParam.Value = sXMLFilter
                oParams = New OleDb.OleDbParameter() {oParam}

                Dim oMatTreeDS As DataSet = Nothing

                Try
                    ' A failed query is swallowed, leaving oMatTreeDS Nothing and the recent list
                    ' empty.
                    oMatTreeDS = oData.FillDataSet("[dbo].[ky_NETSPXMLMatterSearch2]", oParams, True)

                Catch ex As Exception

                End Try

                If oMatTreeDS IsNot Nothing Then
                    If Not oMatTreeDS.Tables Is Nothing Then
                        If oMatTreeDS.Tables.Count > 0 Then
                            If oMatTreeDS.Tables(0).Rows IsNot Nothing Then

                                ' Each row of the first table becomes a MatterItem; CStr throws on
                                ' a DBNull column, and the outer Catch then keeps only the rows
                                ' added before it.
                                For Each oRow As DataRow In oMatTreeDS.Tables(0).Rows

                                    Dim oItm As New MatterItem

                                    oItm.Code = CStr(oRow.Item("Code"))
                                    oItm.Name = CStr(oRow.Item("Name"))
                                    oItm.Description = CStr(oRow.Item("Description"))

                                    oRecentMatters.Add(oItm)

                                Next

                            End If

                        End If
                    End If

                    Try
                        oMatTreeDS.Dispose()
                    Catch
                    End Try
                    oMatTreeDS = Nothing

                End If
                'POPULATE MATTER SEARCH ACTION END

            Catch ex As Exception

            End Try

            ' Bound even when empty, so the cases tab always shows a list once the data object was
            ' created.
            lvRecentCases.ItemsSource = oRecentMatters

            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing

        End If


    End Sub

    ''' <summary>
    ''' Clears the minimize flag in the window's style through its Win32 handle; the handle exists
    ''' only once the window has a source, which is true by the time Activated runs.
    ''' </summary>
    Private Sub DisableMinimizeButton(ByVal oWin As Window)
        Dim oWH As New System.Windows.Interop.WindowInteropHelper(oWin)
        Dim lWinHandle As IntPtr = oWH.Handle
        oWH = Nothing

        Dim lStyle As Integer = GetWindowLong(CInt(lWinHandle), GWL_STYLE)
        ' OR followed by subtraction clears the bit whether it was set or not: with the bit clear,
        ' OR sets it and subtraction removes it; subtracting alone would borrow into higher style
        ' bits.
        lStyle = lStyle Or WS_MINIMIZEBOX 'this enables it
        lStyle = lStyle - WS_MINIMIZEBOX 'this disables it
        SetWindowLong(CInt(lWinHandle), GWL_STYLE, lStyle)
    End Sub

    ''' <summary>
    ''' Opens the DocumentSelectorWindow subkey under the application key with write access, or
    ''' creates it when opening fails or finds nothing. It returns Nothing if both fail. The
    ''' application key is disposed here, while the caller owns and must dispose the returned key.
    ''' </summary>
    Private Function GetWindowRegistryKey() As Microsoft.Win32.RegistryKey

        Dim appKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        Dim oKey As Microsoft.Win32.RegistryKey = Nothing


        Try
            oKey = appKey.OpenSubKey("DocumentSelectorWindow", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oKey Is Nothing Then
            Try
                'Backup Local
                oKey = appKey.CreateSubKey("DocumentSelectorWindow")
            Catch ex As Exception

            End Try
        End If
        If appKey IsNot Nothing Then appKey.Dispose()

        Return oKey

    End Function

    Private Sub DocumentSelectorWindow_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated

        ' This runs on every activation, ahead of the first-time guard, so the style is applied
        ' again each time.
        DisableMinimizeButton(Me)
        ' The stored pins and bounds are applied on the first activation only, so a later one
        ' neither undoes a move nor attaches the size handler again.
        If mbActivated Then Exit Sub
        mbActivated = True
        Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()

        ' The values are the "True"/"False" strings written by ToggleDocFolderPin and the pin
        ' handlers; anything CBool rejects keeps the False default.
        Dim sDocFoldersPinned As String = CStr(oKey.GetValue("DocFoldersPinned", "False"))
        Try
            mbDocFoldersPinned = CBool(sDocFoldersPinned)
        Catch
        End Try

        Dim sPreviewPinned As String = CStr(oKey.GetValue("PreviewPinned", "False"))
        Try
            pvPreview.Pinned = CBool(sPreviewPinned)
        Catch
        End Try

        ' An empty Maximized value means no bounds were saved, since SizeChanged writes all five
        ' values together, so the startup size and position are kept.
        Dim sMaximized As String = CStr(oKey.GetValue("Maximized", String.Empty))
        If Not String.IsNullOrEmpty(sMaximized) Then
            Dim nLeft As Integer = 0
            Dim nTop As Integer = 0
            Dim nWidth As Integer = 0
            Dim nHeight As Integer = 0

            ' Each missing or non-numeric value falls back to 0.
            Try
                nLeft = CInt(oKey.GetValue("Left", "0"))
            Catch
            End Try
            Try
                nTop = CInt(oKey.GetValue("Top", "0"))
            Catch
            End Try
            Try
                nWidth = CInt(oKey.GetValue("Width", "0"))
            Catch
            End Try
            Try
                nHeight = CInt(oKey.GetValue("Height", "0"))
            Catch
            End Try

            'Bounds checking stolen from DragSize.vb
            'Screen size adjustment
            Dim oS As System.Windows.Forms.Screen = System.Windows.Forms.Screen.PrimaryScreen
            Dim [oR] As Drawing.Rectangle = oS.WorkingArea
            ' Two rectangles overlap when each one's left edge is at or before the other's right
            ' edge, and likewise vertically. On overlap the saved bounds are pulled inside the
            ' working area: with an area of 0 to 1920 wide, Left -8 and Width 2000 become Left 0
            ' and Width 1920.
            If ([oR].Left <= nLeft + nWidth And [oR].Right >= nLeft And [oR].Top <= nTop + nHeight And [oR].Bottom >= nTop) = True Then
                If nLeft < [oR].Left Then
                    nLeft = [oR].Left
                End If
                If nTop < [oR].Top Then
                    nTop = [oR].Top
                End If
                If nWidth > [oR].Right - nLeft Then
                    nWidth = [oR].Right - nLeft
                End If
                If nHeight > [oR].Bottom - nTop Then
                    nHeight = [oR].Bottom - nTop
                End If
            End If
            ' The same clamp is repeated for every screen whose working area overlaps, in order,
            ' and each one can only move the bounds inward or shrink them; bounds that overlap no
            ' screen are applied unchanged.
            For Each oS In System.Windows.Forms.Screen.AllScreens

                [oR] = oS.WorkingArea
                If ([oR].Left <= nLeft + nWidth And [oR].Right >= nLeft And [oR].Top <= nTop + nHeight And [oR].Bottom >= nTop) = True Then
                    If nLeft < [oR].Left Then
                        nLeft = [oR].Left
                    End If
                    If nTop < [oR].Top Then
                        nTop = [oR].Top
                    End If
                    If nWidth > [oR].Right - nLeft Then
                        nWidth = [oR].Right - nLeft
                    End If
                    If nHeight > [oR].Bottom - nTop Then
                        nHeight = [oR].Bottom - nTop
                    End If
                End If
            Next

            Me.Left = nLeft
            Me.Top = nTop
            ' When maximized, only the position is restored, so un-maximizing starts from the
            ' default size rather than the saved one.
            If sMaximized = "True" Then
                Me.WindowState = WindowState.Maximized
            Else
                Me.Height = nHeight
                Me.Width = nWidth
            End If
        End If
        oKey.Dispose()

        ' Attached only after the stored values have been read, so the restore above cannot
        ' rewrite them before they are used.
        AddHandler Me.SizeChanged, AddressOf DocumentSelectorWindow_SizeChanged

    End Sub

    ''' <summary>
    ''' Deletes all five bound values, then writes them again for each screen whose working area
    ''' overlaps the window. A window overlapping no screen therefore leaves them deleted, and the
    ''' next first activation keeps the default bounds.
    ''' </summary>
    Private Sub DocumentSelectorWindow_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs)
        Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()

        Try
            oKey.DeleteValue("Left")
        Catch
        End Try

        Try
            oKey.DeleteValue("Top")
        Catch
        End Try

        Try
            oKey.DeleteValue("Height")
        Catch
        End Try

        Try
            oKey.DeleteValue("Width")
        Catch
        End Try

        Try
            oKey.DeleteValue("Maximized")
        Catch
        End Try

        'UPDATE TO MOST DISPLAYED SCREEN
        Dim oS As System.Windows.Forms.Screen
        Dim [oR] As Drawing.Rectangle
        For Each oS In System.Windows.Forms.Screen.AllScreens
            [oR] = oS.WorkingArea
            ' Same overlap test as on activation, using the current bounds; when several screens
            ' overlap, each one writes the same values again.
            If ([oR].Left <= Me.Left + Me.Width And [oR].Right >= Me.Left And [oR].Top <= Me.Top + Me.Height And [oR].Bottom >= Me.Top) = True Then
                oKey.SetValue("Left", Me.Left.ToString, Microsoft.Win32.RegistryValueKind.String)
                oKey.SetValue("Top", Me.Top.ToString, Microsoft.Win32.RegistryValueKind.String)
                oKey.SetValue("Width", Me.Width.ToString, Microsoft.Win32.RegistryValueKind.String)
                oKey.SetValue("Height", Me.Height.ToString, Microsoft.Win32.RegistryValueKind.String)
                If Me.WindowState = WindowState.Maximized Then
                    oKey.SetValue("Maximized", "True")
                Else
                    oKey.SetValue("Maximized", "False")
                End If
            End If
        Next
        oKey.Dispose()

    End Sub

    ''' <summary>
    ''' The matter comes from the DataContext of the element actually clicked, read late-bound once
    ''' reflection confirms the element has that property; a click on empty space or a header finds
    ''' no MatterItem and does nothing.
    ''' </summary>
    Private Sub lvRecentCases_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvRecentCases.MouseDoubleClick
        Dim oMatter As MatterItem = Nothing
        If e.OriginalSource IsNot Nothing Then
            If e.OriginalSource.GetType.GetProperty("DataContext") IsNot Nothing Then
                Try
                    oMatter = TryCast(e.OriginalSource.DataContext, MatterItem)
                Catch
                End Try
            End If
        End If
        If oMatter IsNot Nothing Then
            msSelectedMatter = oMatter.Code
            msSelectedDescription = oMatter.Description
            msSelectedClientName = oMatter.Name

            tbSelectedCase.Text = oMatter.Code
            tbSelectedCaseDescription.Text = (msSelectedClientName.Trim & " / " & msSelectedDescription.Trim)

            oMatter = Nothing

            tiDocuments.IsEnabled = True
            ' The tab is still the cases tab here, so tbSearch_TextChanged returns without
            ' starting a listing.
            tbSearch.Text = String.Empty
            ' Switching tabs raises tabMain_SelectionChanged, which prepares the documents tab for
            ' the matter just stored.
            tabMain.SelectedItem = tiDocuments
        End If
    End Sub

    Private Sub lvRecentCases_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvRecentCases.SelectionChanged
        ' Disabled first, so any selection other than exactly one matter leaves the documents tab
        ' unavailable; a single click fills the fields but does not switch tabs.
        tiDocuments.IsEnabled = False
        If lvRecentCases Is Nothing Then Exit Sub
        If lvRecentCases.SelectedItems Is Nothing Then Exit Sub
        If lvRecentCases.SelectedItems.Count <> 1 Then Exit Sub
        Dim oMatter As MatterItem = CType(lvRecentCases.SelectedItem, MatterItem)
        If oMatter IsNot Nothing Then
            msSelectedMatter = oMatter.Code
            msSelectedDescription = oMatter.Description
            msSelectedClientName = oMatter.Name

            tbSelectedCase.Text = oMatter.Code
            tbSelectedCaseDescription.Text = (msSelectedClientName.Trim & " / " & msSelectedDescription.Trim)

            oMatter = Nothing

            tiDocuments.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the advanced matter search for the logged-on handler, offering a single default
    ''' "Select" choice. The handler, the data object and the search object must all be available;
    ''' if any is missing the method exits, disposing the data object when it was created.
    ''' </summary>
    Private Sub btnAdvancedMatterSearch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAdvancedMatterSearch.Click

        Dim sLoginHandler As String = String.Empty
        Try
            sLoginHandler = ComponentLogon.LogonHandler.sHandler
        Catch
        End Try
        If String.IsNullOrEmpty(sLoginHandler) Then Exit Sub

        Dim oData As EvlavelData.KHData = Nothing
        Try
            oData = New EvlavelData.KHData
        Catch
        End Try
        If oData Is Nothing Then Exit Sub

        Dim oMatSearch As KHWPFMatSearch.MatSearch = Nothing
        Try
            oMatSearch = New KHWPFMatSearch.MatSearch
        Catch
        End Try
        If oMatSearch Is Nothing Then
            Try
                If oData IsNot Nothing Then
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                End If
                oData = Nothing
            Catch
            End Try
            Exit Sub
        End If

        ' The search uses this data object as its connection, which is disposed as soon as the
        ' search call returns.
        oMatSearch.oConn = oData

        Dim bCancelled As Boolean = False
        Dim oMatter As KHWPFMatSearch.MatterListEntry = Nothing

        Dim oSearchChoices As New System.Collections.Generic.List(Of KHWPFMatSearch.MatterSearchChoice)

        Dim oSelectChoice As New KHWPFMatSearch.MatterSearchChoice
        oSelectChoice.ButtonOption = "Select"
        oSelectChoice.DefaultOption = True
        oSearchChoices.Add(oSelectChoice)

        oMatSearch.AdvancedMatterSearchForFramework(System.Windows.Window.GetWindow(Me), IntPtr.Zero, sLoginHandler, "Select " & KHWPFMatSearch.Globals.CaseLabel, "Select " & KHWPFMatSearch.Globals.CaseLabel, bCancelled, oSearchChoices, oMatter, False, False, False, False, String.Empty, Nothing)

        oMatSearch = Nothing
        Try
            oData.Dispose()
        Catch
        End Try

        ' bCancelled and oMatter are ByRef outputs of the search call; oMatter is read
        ' only when the search was not cancelled.
        If bCancelled = False Then

            ' This reads the matter's Matter property, not Code, for the selected code.
            msSelectedMatter = oMatter.Matter
            msSelectedDescription = oMatter.Description
            msSelectedClientName = oMatter.Name

            tbSelectedCase.Text = oMatter.Matter
            tbSelectedCaseDescription.Text = (msSelectedClientName.Trim & " / " & msSelectedDescription.Trim)

            oMatter = Nothing

            tiDocuments.IsEnabled = True
            tbSearch.Text = String.Empty
            tabMain.SelectedItem = tiDocuments

        End If

    End Sub

    ''' <summary>
    ''' SelectionChanged is a routed event that also bubbles up from the list views inside the tabs;
    ''' only changes raised by a TabControl itself pass this check.
    ''' </summary>
    Private Sub tabMain_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles tabMain.SelectionChanged

        Dim oTabControl As System.Windows.Controls.TabControl = Nothing
        Try
            oTabControl = TryCast(e.OriginalSource, System.Windows.Controls.TabControl)
        Catch ex As Exception

        End Try

        If oTabControl Is Nothing Then
            Exit Sub
        End If

        ' Going back to the cases tab clears the chosen matter and disables the documents tab, so
        ' a matter has to be chosen again.
        If tabMain.SelectedItem Is tiCases Then
            tiDocuments.IsEnabled = False
            lvRecentCases.UnselectAll()
            msSelectedMatter = String.Empty
            msSelectedDescription = String.Empty
            msSelectedClientName = String.Empty
            tbSelectedCase.Text = String.Empty
            tbSelectedCaseDescription.Text = String.Empty
            Exit Sub
        End If

        ' If the box held text, TextChanged starts the listing timer here; PrepareDocumentsTab
        ' then restarts it directly or through the folder reload, so only one listing runs.
        tbSearch.Text = String.Empty

        PrepareDocumentsTab()

    End Sub

    Private Sub PrepareDocumentsTab()

        ' Any reload still pending from an earlier visit is dropped before a new one is created.
        If dtReloadDocFolder IsNot Nothing Then
            RemoveHandler dtReloadDocFolder.Tick, AddressOf dtReloadDocFolder_Tick

            Try
                dtReloadDocFolder.Stop()
            Catch
            End Try
            Try
                dtReloadDocFolder.IsEnabled = False
            Catch
            End Try
            dtReloadDocFolder = Nothing

        End If


        ' In folder mode the tree is set up in selection-only mode for the chosen matter and
        ' cleared. Loading is left to the ApplicationIdle timer, so it waits until the dispatcher
        ' has finished higher-priority work such as rendering the tab.
        If DocumentSelector.UseDocFolders = True Then
            gdfControl.Visibility = Visibility.Visible
            dfControl.SelectionOnlyMode = True
            dfControl.IncludeAllNode = True
            dfControl.DefaultRootName = DocumentSelector.DocFolderDefaultRootName
            dfControl.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.DocumentSelectionOnly
            dfControl.FolderID = 0
            dfControl.KeyValue = msSelectedMatter
            dfControl.FileSharingEnabled = False
            dfControl.Clear()

            ' When pinned, the tree and its header are shown. When unpinned, only the narrow show
            ' strip appears, and dfControlShow_MouseEnter expands the tree from it.
            If mbDocFoldersPinned = True Then
                dfControlShow.Visibility = Visibility.Collapsed
                gdfControlHeader.Visibility = Visibility.Visible
                dfControl.Visibility = Visibility.Visible
            Else
                dfControlShow.Visibility = Visibility.Visible
                gdfControlHeader.Visibility = Visibility.Collapsed
                dfControl.Visibility = Visibility.Collapsed
            End If

            If mbDocFoldersPinned = True Then
                imgUnPinned.Visibility = Visibility.Collapsed
                imgPinned.Visibility = Visibility.Visible
            Else
                imgPinned.Visibility = Visibility.Collapsed
                imgUnPinned.Visibility = Visibility.Visible
            End If

            dtReloadDocFolder = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            dtReloadDocFolder.Interval = TimeSpan.FromMilliseconds(100)
            dtReloadDocFolder.IsEnabled = True
            dtReloadDocFolder.Start()
            ' Attaching after Start is fine because the tick cannot run before this method returns
            ' on the same dispatcher thread.
            AddHandler dtReloadDocFolder.Tick, AddressOf dtReloadDocFolder_Tick

        Else

            gdfControl.Visibility = Visibility.Collapsed

            ' Without folders the listing runs through the debounce timer with folder 0.
            StartListDocumentsTimer()

        End If

        ' A pinned preview opens with the stored star weights; the defaults of 2 and 5 give the
        ' preview 2/7 of the width. An unpinned preview keeps its current visibility.
        If pvPreview.Pinned = True Then
            gPreviewShow.Visibility = Visibility.Collapsed
            gPreview.Visibility = Visibility.Visible
            tSizePreview.Visibility = Visibility.Visible
            Dim nStarWeight As Integer

            Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()


            Dim sStoredWidth As String = CStr(oKey.GetValue("MainPreviewWidth", "2"))
            nStarWeight = 2
            Try
                ' A stored value CInt cannot convert leaves the default weight.
                nStarWeight = CInt(sStoredWidth)
            Catch
            End Try
            gcMainPreview.Width = New GridLength(nStarWeight, GridUnitType.Star)

            sStoredWidth = CStr(oKey.GetValue("MainListWidth", "5"))
            nStarWeight = 5
            Try
                nStarWeight = CInt(sStoredWidth)
            Catch
            End Try
            gcMainList.Width = New GridLength(nStarWeight, GridUnitType.Star)
            oKey.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Detaches and drops the listing timer; does nothing when no timer exists.
    ''' </summary>
    Private Sub StopListDocumentsTimer()
        If Me.dtSearchDocuments IsNot Nothing Then

            RemoveHandler dtSearchDocuments.Tick, AddressOf dtSearchDocuments_Tick
            Try
                dtSearchDocuments.IsEnabled = False
            Catch
            End Try
            Try
                dtSearchDocuments.Stop()
            Catch
            End Try
            dtSearchDocuments = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Replacing any pending timer makes rapid typing or folder changes collapse into a single
    ''' listing 200 ms after the last one.
    ''' </summary>
    Private Sub StartListDocumentsTimer()

        StopListDocumentsTimer()

        dtSearchDocuments = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        dtSearchDocuments.Interval = TimeSpan.FromMilliseconds(200)
        dtSearchDocuments.Start()

        AddHandler dtSearchDocuments.Tick, AddressOf dtSearchDocuments_Tick

    End Sub


    ''' <summary>
    ''' Supplies the folder tree's data through the ByRef oDS, using the matter code field rather
    ''' than sKey or iFolderID. If no data object can be made, the whole folder panel is hidden and
    ''' oDS is left as passed in.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As System.Data.DataSet) Handles dfControl.GetTreeView

        Dim oData As EvlavelData.KHData = Nothing
        Try
            oData = New EvlavelData.KHData
        Catch
        End Try

        If oData Is Nothing Then
            gdfControl.Visibility = Visibility.Collapsed
            Exit Sub
        End If

        Dim oMatter As New System.Data.OleDb.OleDbParameter("@matter", OleDb.OleDbType.VarChar, 20)
        oMatter.Value = msSelectedMatter

        Dim oParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {oMatter}

        oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetMatterDocFolderTree]", oParams, True)
        oData.Dispose()

    End Sub

    ''' <summary>
    ''' One-shot: stops and drops itself first, then reloads the tree and selects root folder 0.
    ''' SelectedFolderChanged is detached around that selection so the listing timer starts once,
    ''' directly, instead of twice.
    ''' </summary>
    Private Sub dtReloadDocFolder_Tick(sender As Object, e As System.EventArgs)
        If dtReloadDocFolder IsNot Nothing Then
            RemoveHandler dtReloadDocFolder.Tick, AddressOf dtReloadDocFolder_Tick
            dtReloadDocFolder.Stop()
            dtReloadDocFolder.IsEnabled = False
            dtReloadDocFolder = Nothing
        End If
        dfControl.ReloadTreeview()
        RemoveHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
        dfControl.SelectFolderId(0)
        StartListDocumentsTimer()
        AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
    End Sub

    Private Sub dfControl_SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String) Handles dfControl.SelectedFolderChanged
        StartListDocumentsTimer()
    End Sub

    ''' <summary>
    ''' Marks the window busy, builds a MatterItem from the three selection fields and fetches the
    ''' documents for the folder, type and search text. It then rebinds the list with its selection
    ''' handler detached and clears the preview.
    ''' </summary>
    Private Sub ListDocuments(nFolderID As Integer, nListDocumentType As DocumentListItem.ListDocumentType)
        BusyOrNot.SetBusy()

        Dim oMatter As New MatterItem
        oMatter.Code = msSelectedMatter
        oMatter.Name = msSelectedClientName
        oMatter.Description = msSelectedDescription

        Dim oDocs As List(Of DocumentListItem) = DocumentListItem.GetDocumentList(oMatter, nFolderID, nListDocumentType, tbSearch.Text)

        RemoveHandler lvDocuments.SelectionChanged, AddressOf lvDocuments_SelectionChanged
        lvDocuments.ItemsSource = oDocs
        Dim oDispatcher As System.Windows.Threading.Dispatcher = System.Windows.Window.GetWindow(Me).Dispatcher
        ' A synchronous Invoke at Render priority returns only after queued work at that priority
        ' or higher has run, so selection events caused by the rebind fire before the handler is
        ' attached again.
        oDispatcher.Invoke(New Action(AddressOf SharedGlobals.DummySub), System.Windows.Threading.DispatcherPriority.Render)
        AddHandler lvDocuments.SelectionChanged, AddressOf lvDocuments_SelectionChanged

        pvPreview.Clear()

    End Sub

    ''' <summary>
    ''' Previews only while the preview pane is visible; anything other than exactly one
    ''' DocumentListItem selected clears it.
    ''' </summary>
    Private Sub lvDocuments_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If gPreview.Visibility = Visibility.Collapsed Then Exit Sub
        If lvDocuments Is Nothing Then
            pvPreview.Clear()
            Exit Sub
        End If
        If lvDocuments.SelectedItems Is Nothing Then
            pvPreview.Clear()
            Exit Sub
        End If
        If lvDocuments.SelectedItems.Count <> 1 Then
            pvPreview.Clear()
            Exit Sub
        End If

        Dim oDocListItem As DocumentListItem = Nothing
        Try
            oDocListItem = CType(lvDocuments.SelectedItem, DocumentListItem)
        Catch ex As Exception

        End Try

        If oDocListItem Is Nothing Then
            pvPreview.Clear()
            Exit Sub
        End If

        pvPreview.PreviewFile(oDocListItem.DocumentName, oDocListItem.FilePath, oDocListItem.DocumentType, oDocListItem.RowIMDocID, oDocListItem.TrackReference)

    End Sub

    ''' <summary>
    ''' Clamps the mouse X within gDocInfoData so the list keeps at least 300 px and the preview at
    ''' least 120 px, then uses the two pixel widths as star weights. With ActualWidth 1000 and the
    ''' list at X 10, a mouse at 200 becomes 310, giving list 299 and preview 691. A mouse at 950
    ''' becomes 881, giving list 870 and preview 120.
    ''' </summary>
    Private Sub tSizePreview_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles tSizePreview.DragDelta

        Dim oMousePosition As Point = Mouse.GetPosition(gDocInfoData)

        Dim oLVLocation As Point = lvDocuments.TranslatePoint(New Point(0.0, 0.0), gDocInfoData)

        Dim nMouseX As Integer = CInt(Math.Round(oMousePosition.X))
        If nMouseX - oLVLocation.X < 300 Then
            nMouseX = CInt(300 + oLVLocation.X)
        End If
        If gDocInfoData.ActualWidth - nMouseX + 1 < 120 Then
            nMouseX = CInt(gDocInfoData.ActualWidth - 119)
        End If

        Dim nListWidth As Integer = CInt(nMouseX - oLVLocation.X - 1)

        gcMainList.Width = New GridLength(nListWidth, GridUnitType.Star)
        gcMainPreview.Width = New GridLength(gDocInfoData.ActualWidth - nMouseX + 1, GridUnitType.Star)


        Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()

        ' Stored as strings, which PrepareDocumentsTab and gPreviewShow_MouseEnter read back as
        ' weights.
        oKey.SetValue("MainListWidth", nListWidth.ToString)
        oKey.SetValue("MainPreviewWidth", (gDocInfoData.ActualWidth - nMouseX + 1).ToString)
        oKey.Dispose()

    End Sub

    ''' <summary>
    ''' Resolves the document from the clicked element's DataContext, the same way as for matters.
    ''' Setting DialogResult needs the window to have been opened with ShowDialog.
    ''' </summary>
    Private Sub lvDocuments_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvDocuments.MouseDoubleClick
        Dim oDocListItem As DocumentListItem = Nothing
        If e.OriginalSource IsNot Nothing Then
            If e.OriginalSource.GetType.GetProperty("DataContext") IsNot Nothing Then
                Try
                    oDocListItem = TryCast(e.OriginalSource.DataContext, DocumentListItem)
                Catch
                End Try
            End If
        End If
        If oDocListItem IsNot Nothing Then
            SelectedDocument = oDocListItem
            Dim oW As Window = Window.GetWindow(Me)
            oW.DialogResult = True
            oW.Close()
        End If

    End Sub

    ''' <summary>
    ''' Typing relists documents only while the documents tab is selected.
    ''' </summary>
    Private Sub tbSearch_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles tbSearch.TextChanged
        If tabMain.SelectedItem IsNot tiDocuments Then
            Exit Sub
        End If

        StartListDocumentsTimer()
    End Sub

    ''' <summary>
    ''' Stops itself before listing, so each timer start causes one listing. In folder mode the
    ''' tree's selected folder id is used, and an error reading it keeps folder 0.
    ''' </summary>
    Private Sub dtSearchDocuments_Tick(sender As Object, e As System.EventArgs)
        StopListDocumentsTimer()
        Dim nFolderID As Integer = 0
        If DocumentSelector.UseDocFolders Then
            Try
                If dfControl.SelectedFolder IsNot Nothing Then
                    nFolderID = dfControl.SelectedFolder.id
                End If
            Catch
            End Try
        End If

        ListDocuments(nFolderID, DoListDocumentType)

    End Sub

    ''' <summary>
    ''' Hovering the collapsed strip opens the tree; gdfControl_MouseLeave closes it again unless it
    ''' is pinned.
    ''' </summary>
    Private Sub dfControlShow_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles dfControlShow.MouseEnter
        dfControlShow.Visibility = Visibility.Collapsed
        gdfControlHeader.Visibility = Visibility.Visible
        dfControl.Visibility = Visibility.Visible
    End Sub
    Private Sub gdfControl_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gdfControl.MouseLeave
        If mbDocFoldersPinned = False Then
            gdfControlHeader.Visibility = Visibility.Collapsed
            dfControl.Visibility = Visibility.Collapsed
            dfControlShow.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Flips the pin, swaps the two pin images and saves the new state as "True" or "False". It
    ''' does not change the tree's visibility now; an unpin takes effect at the next mouse leave.
    ''' </summary>
    Private Sub ToggleDocFolderPin(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)

        mbDocFoldersPinned = Not mbDocFoldersPinned
        If mbDocFoldersPinned = True Then
            imgUnPinned.Visibility = Visibility.Collapsed
            imgPinned.Visibility = Visibility.Visible
        Else
            imgPinned.Visibility = Visibility.Collapsed
            imgUnPinned.Visibility = Visibility.Visible
        End If

        Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()
        oKey.SetValue("DocFoldersPinned", mbDocFoldersPinned.ToString, Microsoft.Win32.RegistryValueKind.String)
        oKey.Dispose()

    End Sub

    ''' <summary>
    ''' Opens the collapsed preview with the stored star weights, then previews the current single
    ''' selection. This is needed because lvDocuments_SelectionChanged ignores selections made while
    ''' the pane was hidden.
    ''' </summary>
    Private Sub gPreviewShow_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewShow.MouseEnter
        gPreviewShow.Visibility = Visibility.Collapsed
        gPreview.Visibility = Visibility.Visible
        tSizePreview.Visibility = Visibility.Visible

        Dim nStarWeight As Integer

        Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()


        Dim sStoredWidth As String = CStr(oKey.GetValue("MainPreviewWidth", "2"))
        nStarWeight = 2
        Try
            nStarWeight = CInt(sStoredWidth)
        Catch
        End Try
        gcMainPreview.Width = New GridLength(nStarWeight, GridUnitType.Star)

        sStoredWidth = CStr(oKey.GetValue("MainListWidth", "5"))
        nStarWeight = 5
        Try
            nStarWeight = CInt(sStoredWidth)
        Catch
        End Try
        gcMainList.Width = New GridLength(nStarWeight, GridUnitType.Star)
        oKey.Dispose()

        If lvDocuments Is Nothing Then
            pvPreview.Clear()
            Exit Sub
        End If
        If lvDocuments.SelectedItems Is Nothing Then
            pvPreview.Clear()
            Exit Sub
        End If
        If lvDocuments.SelectedItems.Count <> 1 Then
            pvPreview.Clear()
            Exit Sub
        End If

        Dim oDocListItem As DocumentListItem = Nothing
        Try
            oDocListItem = CType(lvDocuments.SelectedItem, DocumentListItem)
        Catch ex As Exception

        End Try

        If oDocListItem Is Nothing Then
            pvPreview.Clear()
            Exit Sub
        End If

        pvPreview.PreviewFile(oDocListItem.DocumentName, oDocListItem.FilePath, oDocListItem.DocumentType, oDocListItem.RowIMDocID, oDocListItem.TrackReference)

    End Sub
    ''' <summary>
    ''' Persisted so the next first activation restores it, and PrepareDocumentsTab reads it each
    ''' time the documents tab opens.
    ''' </summary>
    Private Sub pvPreview_PinThis() Handles pvPreview.PinThis
        pvPreview.Pinned = True

        Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()
        oKey.SetValue("PreviewPinned", pvPreview.Pinned.ToString, Microsoft.Win32.RegistryValueKind.String)
        oKey.Dispose()
    End Sub
    Private Sub pvPreview_UnpinThis() Handles pvPreview.UnpinThis
        pvPreview.Pinned = False

        Dim oKey As Microsoft.Win32.RegistryKey = GetWindowRegistryKey()
        oKey.SetValue("PreviewPinned", pvPreview.Pinned.ToString, Microsoft.Win32.RegistryValueKind.String)
        oKey.Dispose()
    End Sub

    ''' <summary>
    ''' Collapses an unpinned preview and its splitter and sets the preview column to Auto, so the
    ''' list takes the freed width; it is called when the mouse enters the list, the splitter or the
    ''' matter details.
    ''' </summary>
    Private Sub HidePreviewIfNotPinned()
        If gPreview.Visibility = Visibility.Visible AndAlso pvPreview.Pinned = False Then
            gPreview.Visibility = Visibility.Collapsed
            tSizePreview.Visibility = Visibility.Collapsed
            gPreviewShow.Visibility = Visibility.Visible
            gcMainPreview.Width = GridLength.Auto
        End If
    End Sub

    Private Sub lvDocuments_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lvDocuments.MouseEnter
        Me.HidePreviewIfNotPinned()
    End Sub

    Private Sub tSizePreview_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles tSizePreview.MouseEnter
        Me.HidePreviewIfNotPinned()
    End Sub

    Private Sub gMatterDetails_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gMatterDetails.MouseEnter
        Me.HidePreviewIfNotPinned()
    End Sub
End Class
