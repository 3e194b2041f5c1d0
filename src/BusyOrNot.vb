Imports System.Windows.Input
Imports System.Windows.Threading

Friend Class BusyOrNot

    Private Shared mbBusy As Boolean = False

    ''' <summary>
    ''' Shows the wait cursor until the dispatcher is idle again, that is until the work now under way
    ''' and the rendering it causes are done.
    ''' </summary>
    Friend Shared Sub SetBusy()
        If mbBusy Then Exit Sub
        mbBusy = True
        Mouse.OverrideCursor = Cursors.Wait
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(AddressOf SetNotBusy))
    End Sub

    Private Shared Sub SetNotBusy()
        Mouse.OverrideCursor = Nothing
        mbBusy = False
    End Sub

End Class
