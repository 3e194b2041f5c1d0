' The calling program's part, run from the project's root after stubs/start-db:
'   dotnet run --project example -- EXAMPLE EXAMPLE/0001 9001
' with the handler, the matter and the track reference of the rows in example.sql, which it loads first.
Module Program

    Sub Main(args As String())
        Using oData As New EvlavelData.KHData
            If Not oData.RunSQLCommand(File.ReadAllText("example/example.sql")) Then
                Console.WriteLine("The example's rows could not be loaded: run stubs/start-db first, from the project's root.")
                Return
            End If
        End Using

        ComponentLogon.LogonHandler.sHandler = args(0)
        IManageHandler.SetHandlerCode(ComponentLogon.LogonHandler.sHandler)
        Console.WriteLine("IManageUser: " & IManageHandler.IManageUser)

        Dim sIManageMatter As String = String.Empty
        Console.WriteLine("CheckImanageMatter: " & IManageHandler.CheckImanageMatter(args(1), sIManageMatter) & " " & sIManageMatter)
        Console.WriteLine("StoreFile: " & IManageHandler.StoreFile(args(2)))
        Console.WriteLine("ListIMDocs: " & IManageHandler.ListIMDocs(args(1), sIManageMatter).OuterXml)
    End Sub

End Module
