''' <summary>
''' WPF application class whose Info property builds a fresh AssemblyInfo around the running
''' assembly on every read.
''' </summary>
Class Application
    Inherits System.Windows.Application

    <System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
