' Stand-in for the advanced matter search dialog (KHWPFMatSearch): a plain window that searches all open
' matters through ky_NETSPXMLMatterSearch2 and hands back the one that the user picks.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace KHWPFMatSearch

    Public Class Globals
        Public Shared CaseLabel As String = "Matter"
    End Class

    Public Class MatterListEntry
        Public Property Matter As String
        Public Property Name As String
        Public Property Description As String
    End Class

    Public Class MatterSearchChoice
        Public Property ButtonOption As String
        Public Property DefaultOption As Boolean
    End Class

    Public Class MatSearch
        Public oConn As EvlavelData.KHData

        ''' <summary>
        ''' bCancelled stays True unless a choice's button is pressed with a matter selected, which is
        ''' then handed back in oMatter. The four flags, the filter and the last value are not used here.
        ''' </summary>
        Public Sub AdvancedMatterSearchForFramework(oOwner As Window, nOwner As IntPtr, sHandler As String, sTitle As String, sCaption As String, ByRef bCancelled As Boolean, oChoices As List(Of MatterSearchChoice), ByRef oMatter As MatterListEntry, bFlag1 As Boolean, bFlag2 As Boolean, bFlag3 As Boolean, bFlag4 As Boolean, sFilter As String, oExtra As Object)
            Dim tbSearch As New TextBox
            Dim oColumns As New GridView
            For Each sColumn As String In {"Matter", "Name", "Description"}
                oColumns.Columns.Add(New GridViewColumn With {.Header = sColumn, .DisplayMemberBinding = New Binding(sColumn)})
            Next
            Dim lvMatters As New ListView With {.View = oColumns, .SelectionMode = SelectionMode.Single, .ItemsSource = Search(String.Empty)}
            Dim spButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            Dim dpMain As New DockPanel
            Dim oWindow As New Window With {.Title = sTitle, .Owner = oOwner, .Width = 600, .Height = 400, .Content = dpMain}

            For Each oChoice As MatterSearchChoice In oChoices
                Dim btnChoice As New Button With {.Content = oChoice.ButtonOption, .IsDefault = oChoice.DefaultOption}
                AddHandler btnChoice.Click, Sub() If lvMatters.SelectedItem IsNot Nothing Then oWindow.DialogResult = True
                spButtons.Children.Add(btnChoice)
            Next
            spButtons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True})
            AddHandler tbSearch.TextChanged, Sub() lvMatters.ItemsSource = Search(tbSearch.Text)

            Dim tbCaption As New TextBlock With {.Text = sCaption}
            For Each oElement As UIElement In {tbCaption, tbSearch, spButtons}
                DockPanel.SetDock(oElement, If(oElement Is spButtons, Dock.Bottom, Dock.Top))
                dpMain.Children.Add(oElement)
            Next
            dpMain.Children.Add(lvMatters)

            bCancelled = oWindow.ShowDialog() <> True
            If Not bCancelled Then oMatter = CType(lvMatters.SelectedItem, MatterListEntry)
        End Sub

        Private Function Search(sText As String) As List(Of MatterListEntry)
            Dim oSearch As New OleDbParameter("@Search", OleDbType.VarWChar, -1)
            oSearch.Value = New XElement("search", New XAttribute("closed", "N"), New XAttribute("howmany", "500"), New XAttribute("handler", String.Empty), New XAttribute("search", sText)).ToString()
            Return (From oRow As DataRow In oConn.FillDataSetWithoutTransaction("[dbo].[ky_NETSPXMLMatterSearch2]", {oSearch}, True).Tables(0).Rows
                    Select New MatterListEntry With {.Matter = oRow("Code").ToString(), .Name = oRow("Name").ToString(), .Description = oRow("Description").ToString()}).ToList()
        End Function
    End Class

End Namespace
