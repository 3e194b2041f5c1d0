' Finds or creates per-user registry keys and probes machine-wide registry entries. Each
' Get...RegistryKey function walks down from HKEY_CURRENT_USER\Software one level at a time. At
' each level it opens the key for read-write and creates it when the open fails, then hands the
' leaf key to the caller and disposes the intermediate keys. GetOfficeVersion reads a class
' registration's CurVer value and turns its trailing number into an integer, using 0 when that
' fails. IsGhostscriptActive looks up an uninstall entry on its first call and caches the result
' and a derived executable path in shared fields, which GhostScriptPath reads back after forcing
' that lookup.
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.IO

Class RegCode
    ''' <summary>
    ''' Set at the start of the first IsGhostscriptActive call, before the search runs, so later
    ''' calls return the cached answer even when that search found nothing.
    ''' </summary>
    Private Shared mbGhostScriptChecked As Boolean
    Private Shared mbGhostScriptActive As Boolean
    ''' <summary>
    ''' Holds the install directory plus the executable name, or an empty string when the entry has
    ''' no path value; only IsGhostscriptActive and GhostScriptPath assign it.
    ''' </summary>
    Private Shared msGhostScriptPath As String

    ''' <summary>
    ''' Returns the integer after the last dot of the CurVer default value under a class
    ''' registration in HKEY_CLASSES_ROOT, or 0 when a key is missing, unreadable, or the suffix is
    ''' not numeric. For a value such as "A.Application.16", the substring step leaves "16" and CInt
    ''' gives 16.
    ''' </summary>
    Friend Shared Function GetOfficeVersion() As Integer
        Dim reg As RegistryKey
        Dim sVersion As String
        Dim iVersion As Integer

        Try
            reg = Registry.ClassesRoot.OpenSubKey("Outlook.Application", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            Return 0
        End Try

        ' Nothing means the class is not registered, so there is no version to read.
        If reg Is Nothing Then Return 0

        ' Keeps a reference to the parent key so the Finally block can close it whether opening
        ' CurVer succeeds, returns Nothing, or throws; the child key holds its own handle.
        Dim regOutlook As RegistryKey = reg
        Try
            reg = reg.OpenSubKey("CurVer", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            Return (0)
        Finally
            regOutlook.Dispose()
        End Try

        ' A missing CurVer subkey leaves no version text to parse.
        If reg Is Nothing Then Return (0)

        ' The empty name reads the key's default value; "0" is used when that value is unset, and
        ' it later parses to 0.
        sVersion = reg.GetValue("", "0").ToString
        reg.Dispose()

        Try
            ' LastIndexOf returns -1 when there is no dot, so the substring starts at 0 and the
            ' whole string is kept; for example "15" stays "15".
            sVersion = sVersion.Substring((sVersion.LastIndexOf(".") + 1))
        Catch ex As Exception

        End Try

        Try
            ' Non-numeric text such as "" or "abc" makes CInt throw, and the function then returns
            ' 0.
            iVersion = CInt(sVersion)
        Catch ex As Exception
            Return 0
        End Try

        Return iVersion
    End Function

    ''' <summary>
    ''' Opens HKEY_CURRENT_USER\Software\Evlavel\&lt;assembly name&gt; for writing and creates any
    ''' missing level. Returns Nothing if any level can neither be opened nor created. The returned
    ''' key is not closed here.
    ''' </summary>
    Friend Shared Function GetAppRegistryKey() As RegistryKey
        Dim regKey As RegistryKey
        Dim regKeyParent As RegistryKey
        Dim regEvlaVel As RegistryKey
        Dim appName As String

        appName = ""
        Try
            ' The assembly display name starts with the simple name followed by a comma and the
            ' version, culture and key-token parts. Cutting at the first comma keeps only the
            ' simple name, e.g. "MyApp, Version=..., Culture=..." becomes "MyApp". With no comma,
            ' Substring throws and appName keeps the full string assigned just before.
            appName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            appName = appName.Substring(0, appName.IndexOf(",")) '"TestKHDMS"
        Catch ex As Exception
        End Try
        ' Covers the case where reflection threw before assigning, so CreateSubKey is never given
        ' an empty leaf name.
        If String.IsNullOrEmpty(appName) Then
            appName = "Unknown"
        End If

        'HKEY_CURRENT_USER
        regKeyParent = Nothing
        Try
            ' Each level is first opened for read-write. An exception here is swallowed so the
            ' create branch still runs, and only a failed create ends the whole walk.
            regKeyParent = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If (regKeyParent Is Nothing) Then
            Try
                ' CreateSubKey also opens a key that already exists, so this branch handles an
                ' open that threw as well as a key that is truly absent.
                regKeyParent = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        ' Also guards against a create that returned Nothing without throwing.
        If (regKeyParent Is Nothing) Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel
        regEvlaVel = Nothing
        Try
            regEvlaVel = regKeyParent.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regEvlaVel Is Nothing Then
            Try
                regEvlaVel = regKeyParent.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regEvlaVel Is Nothing Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel\<appname>
        regKey = Nothing
        Try
            regKey = regEvlaVel.OpenSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regKey Is Nothing Then
            Try
                regKey = regEvlaVel.CreateSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regKey Is Nothing Then Return Nothing

        ' The intermediate handles are released only on this success path; the leaf key has its
        ' own handle and stays usable after they close.
        regEvlaVel.Dispose()
        regKeyParent.Dispose()
        Return regKey
    End Function

    ''' <summary>
    ''' Same open-or-create walk as GetAppRegistryKey, but the leaf is the fixed name set below
    ''' instead of the assembly name, so every assembly that calls it shares one key.
    ''' </summary>
    Friend Shared Function GetLauncherRegistryKey() As RegistryKey
        Dim regKey As RegistryKey
        Dim regKeyParent As RegistryKey
        Dim regEvlaVel As RegistryKey
        Dim appName As String

        appName = "KHLocalFrameworkLauncher"

        'HKEY_CURRENT_USER
        regKeyParent = Nothing
        Try
            regKeyParent = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If (regKeyParent Is Nothing) Then
            Try
                regKeyParent = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If (regKeyParent Is Nothing) Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel
        regEvlaVel = Nothing
        Try
            regEvlaVel = regKeyParent.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regEvlaVel Is Nothing Then
            Try
                regEvlaVel = regKeyParent.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regEvlaVel Is Nothing Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel\<appname>
        regKey = Nothing
        Try
            regKey = regEvlaVel.OpenSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regKey Is Nothing Then
            Try
                regKey = regEvlaVel.CreateSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regKey Is Nothing Then Return Nothing

        regEvlaVel.Dispose()
        regKeyParent.Dispose()
        Return regKey
    End Function

    ''' <summary>
    ''' Uses the identical three-level walk with another fixed leaf name beside the others; the
    ''' caller receives the open leaf key and is responsible for disposing it.
    ''' </summary>
    Friend Shared Function GetDesignRegistryKey() As RegistryKey
        Dim regKey As RegistryKey
        Dim regKeyParent As RegistryKey
        Dim regEvlaVel As RegistryKey
        Dim appName As String

        appName = "KHDesign"

        'HKEY_CURRENT_USER
        regKeyParent = Nothing
        Try
            regKeyParent = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If (regKeyParent Is Nothing) Then
            Try
                regKeyParent = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If (regKeyParent Is Nothing) Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel
        regEvlaVel = Nothing
        Try
            regEvlaVel = regKeyParent.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regEvlaVel Is Nothing Then
            Try
                regEvlaVel = regKeyParent.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regEvlaVel Is Nothing Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel\<appname>
        regKey = Nothing
        Try
            regKey = regEvlaVel.OpenSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regKey Is Nothing Then
            Try
                regKey = regEvlaVel.CreateSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regKey Is Nothing Then Return Nothing

        regEvlaVel.Dispose()
        regKeyParent.Dispose()
        Return regKey
    End Function
    ''' <summary>
    ''' Walks four levels instead of three, down to Spelling\Dictionaries under the current user's
    ''' Software subtree, and creates any missing level with read-write access. It returns Nothing
    ''' as soon as a level can be neither opened nor created.
    ''' </summary>
    Friend Shared Function GetDictionaryRegistryKey() As RegistryKey
        Dim regKey As RegistryKey
        Dim regKeyParent As RegistryKey
        Dim regMicrosoft As RegistryKey
        Dim regSpelling As RegistryKey

        'HKEY_CURRENT_USER
        regKeyParent = Nothing
        Try
            regKeyParent = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If (regKeyParent Is Nothing) Then
            Try
                regKeyParent = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If (regKeyParent Is Nothing) Then Return Nothing

        'HKEY_CURRENT_USER\Software\Microsoft
        regMicrosoft = Nothing
        Try
            regMicrosoft = regKeyParent.OpenSubKey("Microsoft", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regMicrosoft Is Nothing Then
            Try
                regMicrosoft = regKeyParent.CreateSubKey("Microsoft", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regMicrosoft Is Nothing Then Return Nothing

        'Software\Microsoft\Spelling
        regSpelling = Nothing
        Try
            regSpelling = regMicrosoft.OpenSubKey("Spelling", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regSpelling Is Nothing Then
            Try
                regSpelling = regMicrosoft.CreateSubKey("Spelling", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regSpelling Is Nothing Then Return Nothing

        'Software\Microsoft\Spelling\Dictionaries
        regKey = Nothing
        Try
            regKey = regSpelling.OpenSubKey("Dictionaries", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regKey Is Nothing Then
            Try
                regKey = regSpelling.CreateSubKey("Dictionaries", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regKey Is Nothing Then Return Nothing

        ' Intermediate keys are closed innermost first, and the Dictionaries key stays open for
        ' the caller.
        regSpelling.Dispose()
        regMicrosoft.Dispose()
        regKeyParent.Dispose()
        Return regKey
    End Function
    ''' <summary>
    ''' Caches the answer in shared fields: the checked flag is set before the search, so a search
    ''' that finds nothing is not repeated on later calls.
    ''' </summary>
    Public Shared Function IsGhostscriptActive() As Boolean
        If Not mbGhostScriptChecked Then
            mbGhostScriptChecked = True
            Dim reg As RegistryKey = Nothing

            'In windows, GPL is registered in "LocalMachine":
            Try
                ' First attempt: the uninstall entry through the process's default registry view,
                ' opened read-only.
                reg = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
            Catch ex As Exception
                reg = Nothing
            End Try
            If reg Is Nothing Then
                Try
                    ' Second attempt: the explicit 32-bit node on a 64-bit system, where a 32-bit
                    ' installer registers its entry.
                    reg = Registry.LocalMachine.OpenSubKey("Software\Wow6432node\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", RegistryKeyPermissionCheck.ReadSubTree)
                Catch ex As Exception
                    reg = Nothing
                End Try
            End If

            If reg Is Nothing Then
                Try
                    ' Last attempt: the 64-bit view opened directly, which a 32-bit process would
                    ' otherwise be redirected away from.
                    reg = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                    reg = reg.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
                Catch ex As Exception
                End Try
            End If

            If reg IsNot Nothing Then
                ' Finding the key is enough to count as installed, even when its path value is
                ' absent.
                mbGhostScriptActive = True

                ' The installer's App Path value is the install directory; for "D:\Tools\gs" the
                ' cached path becomes "D:\Tools\gs\gswin32c".
                Dim sPath As String = reg.GetValue("Inno Setup: App Path", "").ToString
                If String.IsNullOrEmpty(sPath) Then
                    msGhostScriptPath = ""
                Else
                    msGhostScriptPath = sPath
                    msGhostScriptPath += "\gswin32c"
                End If

                reg.Dispose()
                reg = Nothing
            End If
        End If

        Return mbGhostScriptActive
    End Function
    ''' <summary>
    ''' Return path to "gswin32c.exe" when GPL is installed and keeps its standard path.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GhostScriptPath() As String

        ' Forces the cached lookup first, so callers need not call IsGhostscriptActive beforehand;
        ' when nothing is installed, the shared path is reset to empty.
        If Not IsGhostscriptActive() Then
            msGhostScriptPath = ""
            Return msGhostScriptPath
        End If

        ' Turns a Nothing or empty cached path into an empty string, so callers get a non-Nothing
        ' result.
        If String.IsNullOrEmpty(msGhostScriptPath) Then
            Return ""
        End If

        Return msGhostScriptPath
    End Function
    ''' <summary>
    ''' Same layout as GetAppRegistryKey, with the fixed name Skin under Evlavel.
    ''' </summary>
    Friend Shared Function GetEvlavelSkinRegistryKey() As RegistryKey
        Dim regKey As RegistryKey
        Dim regKeyParent As RegistryKey
        Dim regEvlaVel As RegistryKey
        Dim appName As String

        appName = "Skin"

        'HKEY_CURRENT_USER
        regKeyParent = Nothing
        Try
            regKeyParent = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If (regKeyParent Is Nothing) Then
            Try
                regKeyParent = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If (regKeyParent Is Nothing) Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel
        regEvlaVel = Nothing
        Try
            regEvlaVel = regKeyParent.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regEvlaVel Is Nothing Then
            Try
                regEvlaVel = regKeyParent.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regEvlaVel Is Nothing Then Return Nothing

        'HKEY_CURRENT_USER\Software\Evlavel\<appname>
        regKey = Nothing
        Try
            regKey = regEvlaVel.OpenSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If regKey Is Nothing Then
            Try
                regKey = regEvlaVel.CreateSubKey(appName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If regKey Is Nothing Then Return Nothing

        ' As in the sibling functions, only the two intermediate keys are closed here, after every
        ' level has been opened or created.
        regEvlaVel.Dispose()
        regKeyParent.Dispose()
        Return regKey
    End Function
End Class
