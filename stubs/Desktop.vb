' Stand-ins for the desktop program that loads this library: its log-on (ComponentLogon) and its local
' configuration (KHCommonControls), which here is the environment.

Namespace ComponentLogon
    Public Class LogonHandler
        ''' <summary>
        ''' The logged-on handler's code, set by the calling program.
        ''' </summary>
        Public Shared sHandler As String = String.Empty
    End Class
End Namespace

Namespace KHCommonControls
    Public Class SharedProc
        ''' <summary>
        ''' The environment variable of that name, "" when it is not set.
        ''' </summary>
        Public Shared Function GetConfigurationSetting(sName As String) As String
            Return If(Environment.GetEnvironmentVariable(sName), String.Empty)
        End Function
    End Class
End Namespace
