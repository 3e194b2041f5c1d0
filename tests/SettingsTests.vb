''' <summary>
''' The account, integration and configuration answers of IManageHandler and DocumentSelector.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SetHandlerCode_DecryptsTheHandlersAccount_AndLeavesItEmptyWithoutSettings()
        ' The user ID and password are stored encrypted. The password holds an apostrophe and is
        ' long, so decryption is tested beyond a short value.
        Run("DELETE FROM UserSettings WHERE Handler IN (@p0, @p1)", "TST1", "TST2")
        Run("INSERT INTO UserSettings VALUES (@p0, @p1, @p2), (@p0, @p3, @p4)", "TST1", "IManageUserID", Encryption.Encrypt("jsmith"), "IManagePassword", Encryption.Encrypt("s3cret' and a passphrase of several blocks"))
        ' Kept answers are forgotten before each SetHandlerCode so that one handler's account
        ' cannot carry over to the next.
        ResetIManageHandler()
        IManageHandler.SetHandlerCode("TST1")
        Assert.Equal("jsmith", IManageHandler.IManageUser)
        Assert.Equal("s3cret' and a passphrase of several blocks", IManageHandler.IManagePassword)

        ResetIManageHandler()
        IManageHandler.SetHandlerCode("TST2")
        ' TST2 has no rows, so the user is expected to be empty, and the password may be either
        ' empty or Nothing.
        Assert.Equal(String.Empty, IManageHandler.IManageUser)
        Assert.True(String.IsNullOrEmpty(IManageHandler.IManagePassword))
    End Sub

    <Fact>
    Public Sub IManageActive_FollowsTheConfiguration_AndIsOffWithoutOne()
        ' SetIManageConfig forgets the kept answers, so each change to the active flag is read
        ' afresh. With no configuration row at all, iManage counts as off.
        SetIManageConfig(1, "imserver")
        Assert.True(IManageHandler.bIManageActive)
        SetIManageConfig(0, "imserver")
        Assert.False(IManageHandler.bIManageActive)
        Run("DELETE FROM IManageConfig")
        ResetIManageHandler()
        Assert.False(IManageHandler.bIManageActive)
    End Sub

    <Fact>
    Public Sub IsRestAPI_IsTrueForAnActiveHttpsServer_AndWorkedOutAgainAfterResetAPI()
        SetIManageConfig(1, "https://imanage.example")
        Assert.Equal("https://imanage.example", IManageHandler.IManageServer)
        Assert.True(IManageHandler.IsRestAPI)

        ' The server is read afresh, but the REST answer is kept until ResetAPI.
        Run("UPDATE IManageConfig SET IManageInstance = @p0", "imserver")
        ' Only the server, database and mapping fields are forgotten, so the kept REST answer
        ' stays true even though the server is now plain. Only ResetAPI makes it be worked out
        ' again.
        ResetIManageHandler("msIManageServer", "msIManageDatabase", "msIManageMapTo")
        Assert.True(IManageHandler.IsRestAPI)
        IManageHandler.ResetAPI()
        Assert.False(IManageHandler.IsRestAPI)

        ' An inactive configuration is not REST, even with an https server.
        SetIManageConfig(0, "https://imanage.example")
        Assert.False(IManageHandler.IsRestAPI)
    End Sub

    <Fact>
    Public Sub IManageConnected_NeedsAnAuthenticationForRESTOnly()
        SetIManageConfig(1, "imserver")
        Assert.True(IManageHandler.IManageConnected)
        SetIManageConfig(1, "https://imanage.example")
        Assert.False(IManageHandler.IManageConnected)
        ' A plain server counts as connected without any login, while REST needs a current
        ' authentication. The Finally block clears it because that state is shared with later
        ' tests.
        KHIManageIntegration.cIM2Login.CurrentAuthentication = New Object
        Try
            Assert.True(IManageHandler.IManageConnected)
        Finally
            KHIManageIntegration.cIM2Login.CurrentAuthentication = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DefaultClassAndFolder_ComeFromTheSystemSettings_ElseFallBack()
        Run("DELETE FROM SystemSettings WHERE Name IN (@p0, @p1)", "IManageDefaultClass", "IManageDefaultFolder")
        ' Both values are kept after first use, so the handler must be reset before the settings
        ' table is read again.
        ResetIManageHandler()
        Assert.Equal("LEGAL", IManageHandler.DefaultIManageClass)
        Assert.Equal("Documents\Legal", IManageHandler.DefaultIManageFolder)

        Run("INSERT INTO SystemSettings VALUES (@p0, @p1), (@p2, @p3)", "IManageDefaultClass", "CORR", "IManageDefaultFolder", "Documents\Correspondence")
        ResetIManageHandler()
        Assert.Equal("CORR", IManageHandler.DefaultIManageClass)
        Assert.Equal("Documents\Correspondence", IManageHandler.DefaultIManageFolder)
    End Sub

    <Fact>
    Public Sub CheckImanageMatter_HandsBackTheMapping_AndNeedsOneOnlyForREST()
        ' TST/0002 is given no mapping row.
        Run("DELETE FROM IManageMatters WHERE Matter IN (@p0, @p1)", "TST/0001", "TST/0002")
        Run("INSERT INTO IManageMatters VALUES (@p0, @p1, @p2, @p3)", "TST/0001", "1234", "0001", "1234.0001")
        SetIManageConfig(1, "https://imanage.example")
        Dim sIManageMatter As String = Nothing
        Assert.True(IManageHandler.CheckImanageMatter("TST/0001", sIManageMatter))
        Assert.Equal("1234.0001", sIManageMatter)
        ' With REST active, a matter without a mapping fails and the out value is set to empty.
        Assert.False(IManageHandler.CheckImanageMatter("TST/0002", sIManageMatter))
        Assert.Equal(String.Empty, sIManageMatter)

        SetIManageConfig(1, "imserver")
        ' Without REST, either because the server is plain or iManage is inactive, the check
        ' passes even with no mapping.
        Assert.True(IManageHandler.CheckImanageMatter("TST/0002", sIManageMatter))
        SetIManageConfig(0, "https://imanage.example")
        Assert.True(IManageHandler.CheckImanageMatter("TST/0002", sIManageMatter))
    End Sub

    <Fact>
    Public Sub DocFolderSettings_ComeFromTheConfiguration()
        Try
            ' Only the exact text "True" turns doc folders on, so "true" gives False.
            Environment.SetEnvironmentVariable("UseDocFolders", "True")
            Assert.True(DocumentSelector.UseDocFolders)
            Environment.SetEnvironmentVariable("UseDocFolders", "true")
            Assert.False(DocumentSelector.UseDocFolders)

            ' The root name is trimmed, and when it is unset it falls back to "Documents".
            Environment.SetEnvironmentVariable("DocFolderDefaultRootName", "  Matter Files ")
            Assert.Equal("Matter Files", DocumentSelector.DocFolderDefaultRootName)
            Environment.SetEnvironmentVariable("DocFolderDefaultRootName", Nothing)
            Assert.Equal("Documents", DocumentSelector.DocFolderDefaultRootName)
        Finally
            Environment.SetEnvironmentVariable("UseDocFolders", Nothing)
        End Try
    End Sub

End Class
