' Stand-in for the Evlavel data layer (EvlavelData.KHData): a connection to the database that the setting
' EVLAVEL_CONNECTION names, by default the MariaDB stand-in that stubs/start-db starts on this machine.
Imports System.Data.OleDb

Namespace EvlavelData

    Public Class KHData
        Implements IDisposable

        Private msApplicationName As String = String.Empty
        Private moConnection As OleDbConnection

        Public Property CurrentHandlerCode As String

        Public Sub ApplicationName(sName As String)
            msApplicationName = sName
        End Sub

        ''' <summary>
        ''' Opened on first use; a failed open throws.
        ''' </summary>
        Public ReadOnly Property EvlavelConnection As OleDbConnection
            Get
                If moConnection Is Nothing Then
                    Dim sConnection As String = KHCommonControls.SharedProc.GetConfigurationSetting("EVLAVEL_CONNECTION")
                    If sConnection = "" Then sConnection = "Server=127.0.0.1;Database=dbo;User ID=evlavel;Password=evlavel"
                    moConnection = New OleDbConnection(sConnection & ";Application Name=" & msApplicationName)
                End If
                Return moConnection
            End Get
        End Property

        Public ReadOnly Property ConnectionIsOpen As Boolean
            Get
                Return moConnection IsNot Nothing AndAlso moConnection.Connection.State = ConnectionState.Open
            End Get
        End Property

        Public Sub CloseConnection()
            If moConnection IsNot Nothing Then moConnection.Connection.Dispose()
            moConnection = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CloseConnection()
        End Sub

        ''' <summary>
        ''' Returns False when the command fails.
        ''' </summary>
        Public Function RunSQLCommand(sSQL As String) As Boolean
            Try
                Call New OleDbCommand(sSQL, EvlavelConnection).Command.ExecuteNonQuery()
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function FillDataSet(sName As String, oParameters As OleDbParameter(), bStoredProcedure As Boolean) As DataSet
            Dim oTransaction As OleDbTransaction = EvlavelConnection.BeginTransaction(IsolationLevel.ReadCommitted)
            Dim oDataSet As DataSet = Fill(sName, oParameters, bStoredProcedure, oTransaction)
            oTransaction.Commit()
            Return oDataSet
        End Function

        Public Function FillDataSetWithoutTransaction(sName As String, oParameters As OleDbParameter(), bStoredProcedure As Boolean) As DataSet
            Return Fill(sName, oParameters, bStoredProcedure, Nothing)
        End Function

        ''' <summary>
        ''' A stored procedure is called with its parameters in the order given; otherwise sName is SQL
        ''' that names the parameters itself.
        ''' </summary>
        Private Function Fill(sName As String, oParameters As OleDbParameter(), bStoredProcedure As Boolean, oTransaction As OleDbTransaction) As DataSet
            If bStoredProcedure Then sName &= " " & String.Join(", ", oParameters.Select(Function(oParameter) oParameter.Parameter.ParameterName))
            Dim oCommand As New OleDbCommand(sName, EvlavelConnection)
            oCommand.Transaction = oTransaction
            oCommand.Command.Parameters.AddRange(oParameters.Select(Function(oParameter) oParameter.Parameter).ToArray())
            Dim oDataSet As New DataSet
            Call New OleDbDataAdapter(oCommand).Fill(oDataSet, "Table")
            Return oDataSet
        End Function

    End Class

End Namespace
