' Stand-in for network file access (KHNetworkSecurity), through System.IO.

Namespace KHNetworkSecurity
    Public Class NetworkSecurity
        Public Shared Function FileExists(sPath As String) As Boolean
            Return File.Exists(sPath)
        End Function

        Public Shared Sub FileCopy(sSource As String, sDestination As String, bOverwrite As Boolean)
            File.Copy(sSource, sDestination, bOverwrite)
        End Sub

        Public Shared Function DirectoryExists(sPath As String) As Boolean
            Return Directory.Exists(sPath)
        End Function

        Public Shared Sub DirectoryCreate(sPath As String)
            Directory.CreateDirectory(sPath)
        End Sub

        Public Shared Function DirectoryGetDirectories(sPath As String) As String()
            Return Directory.GetDirectories(sPath)
        End Function

        Public Shared Sub DirectoryDelete(sPath As String, bRecursive As Boolean)
            Directory.Delete(sPath, bRecursive)
        End Sub
    End Class
End Namespace
