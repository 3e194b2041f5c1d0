' Stand-in for the document folder tree control (KHDocFolderTree): a plain tree of a matter's folders under
' a root node named DefaultRootName, which is folder 0. It raises GetTreeView to get its rows (id, parentid
' and name; parentid 0 hangs a folder under the root) and SelectedFolderChanged when a folder is picked.
' Folder maintenance and file sharing are not rebuilt.
Imports System.Windows
Imports System.Windows.Controls

Namespace KHDocFolderTree

    Public Enum DocFolderMaintenanceMode
        DocumentSelectionOnly
    End Enum

    Public Class DocFolder
        Public Property id As Integer
        Public Property Name As String
        Public Property Path As String
    End Class

    Public Class DocFolderControl
        Inherits TreeView

        Public Event GetTreeView(MaintenanceMode As DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet)
        Public Event SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String)

        Public Property SelectionOnlyMode As Boolean
        Public Property IncludeAllNode As Boolean
        Public Property DefaultRootName As String
        Public Property MaintenanceMode As DocFolderMaintenanceMode
        Public Property FolderID As Integer
        Public Property KeyValue As String
        Public Property FileSharingEnabled As Boolean

        Public ReadOnly Property SelectedFolder As DocFolder
            Get
                Return TryCast(TryCast(SelectedItem, TreeViewItem)?.Tag, DocFolder)
            End Get
        End Property

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Sub ReloadTreeview()
            Dim oDS As DataSet = Nothing
            RaiseEvent GetTreeView(MaintenanceMode, KeyValue, FolderID, oDS)
            Clear()
            Dim oRoot As TreeViewItem = NewNode(New DocFolder With {.id = 0, .Name = DefaultRootName, .Path = DefaultRootName})
            oRoot.IsExpanded = True
            Items.Add(oRoot)
            If oDS IsNot Nothing Then AddFolders(oRoot, oDS.Tables(0))
        End Sub

        Public Sub SelectFolderId(nFolderID As Integer)
            SelectFolderId(Items, nFolderID)
        End Sub

        Protected Overrides Sub OnSelectedItemChanged(e As RoutedPropertyChangedEventArgs(Of Object))
            MyBase.OnSelectedItemChanged(e)
            If SelectedFolder IsNot Nothing Then RaiseEvent SelectedFolderChanged(SelectedFolder.id, SelectedFolder.Name, SelectedFolder.Path)
        End Sub

        Private Sub AddFolders(oParent As TreeViewItem, oRows As DataTable)
            Dim oParentFolder As DocFolder = CType(oParent.Tag, DocFolder)
            For Each oRow As DataRow In oRows.Select("parentid = " & oParentFolder.id)
                Dim sName As String = oRow("name").ToString()
                Dim oNode As TreeViewItem = NewNode(New DocFolder With {.id = CInt(oRow("id")), .Name = sName, .Path = oParentFolder.Path & "\" & sName})
                oParent.Items.Add(oNode)
                AddFolders(oNode, oRows)
            Next
        End Sub

        Private Shared Function NewNode(oFolder As DocFolder) As TreeViewItem
            Return New TreeViewItem With {.Header = oFolder.Name, .Tag = oFolder}
        End Function

        Private Sub SelectFolderId(oItems As ItemCollection, nFolderID As Integer)
            For Each oNode As TreeViewItem In oItems
                If CType(oNode.Tag, DocFolder).id = nFolderID Then oNode.IsSelected = True
                SelectFolderId(oNode.Items, nFolderID)
            Next
        End Sub
    End Class

End Namespace
