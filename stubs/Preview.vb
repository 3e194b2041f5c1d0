' Stand-in for the document previewer (KHDocumentPreview), a renderer that is not rebuilt: it shows the
' document's name and path, renders nothing, and has a pin toggle that raises PinThis and UnpinThis.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace KHDocumentPreview

    Public Class PreviewControl
        Inherits DockPanel

        Private ReadOnly tbPin As New ToggleButton With {.Content = "Pin"}
        Private ReadOnly tbDocument As New TextBlock With {.TextWrapping = TextWrapping.Wrap}

        Public Event PinThis()
        Public Event UnpinThis()

        Public Sub New()
            SetDock(tbPin, Dock.Top)
            Children.Add(tbPin)
            Children.Add(tbDocument)
            AddHandler tbPin.Click, AddressOf tbPin_Click
        End Sub

        Public Property Pinned As Boolean
            Get
                Return tbPin.IsChecked = True
            End Get
            Set(value As Boolean)
                tbPin.IsChecked = value
            End Set
        End Property

        Public Sub Clear()
            tbDocument.Text = String.Empty
        End Sub

        Public Sub PreviewFile(sName As String, sPath As String, nDocumentType As Integer, sIMDocID As String, nTrackReference As Integer)
            tbDocument.Text = sName & Environment.NewLine & sPath
        End Sub

        Private Sub tbPin_Click(sender As Object, e As RoutedEventArgs)
            If Pinned Then
                RaiseEvent PinThis()
            Else
                RaiseEvent UnpinThis()
            End If
        End Sub
    End Class

End Namespace
