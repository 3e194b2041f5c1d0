' Stand-in for the OLE DB data provider (System.Data.OleDb), which runs on Windows only: the members that
' the library calls, handing on to MySqlConnector and the MariaDB stand-in of the Evlavel database.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace System.Data.OleDb

    Public Enum OleDbType
        [Integer]
        VarChar
        VarWChar
    End Enum

    Public Class OleDbConnection
        Friend ReadOnly Connection As MySqlConnection

        Friend Sub New(sConnectionString As String)
            Connection = New MySqlConnection(sConnectionString)
            Connection.Open()
        End Sub

        Public Function BeginTransaction(nIsolationLevel As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Connection.BeginTransaction(nIsolationLevel))
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Transaction As MySqlTransaction

        Friend Sub New(oTransaction As MySqlTransaction)
            Transaction = oTransaction
        End Sub

        Public Sub Commit()
            Transaction.Commit()
        End Sub

        Public Sub Rollback()
            Transaction.Rollback()
        End Sub

        Public Sub Dispose()
            Transaction.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The type and size are SQL Server's; MariaDB takes the value as it is.
    ''' </summary>
    Public Class OleDbParameter
        Friend ReadOnly Parameter As New MySqlParameter

        Public Sub New(sName As String, nType As OleDbType, nSize As Integer)
            Parameter.ParameterName = sName
        End Sub

        Public Property Value As Object
            Get
                Return Parameter.Value
            End Get
            Set(value As Object)
                Parameter.Value = value
            End Set
        End Property
    End Class

    Public Class OleDbCommand
        ' SQL Server calls a procedure as "[dbo].[name] 'a', 'b'" or "EXEC [dbo].[name] 'a'"; MariaDB as
        ' "CALL dbo.name('a', 'b')". Any other SQL is passed on as it is.
        Private Shared ReadOnly moCallForm As New Regex("^\s*(?:EXEC\s+)?\[(\w+)\]\.\[(\w+)\]\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Friend ReadOnly Command As MySqlCommand

        Public Sub New(sSQL As String, oConnection As OleDbConnection)
            Command = New MySqlCommand(moCallForm.Replace(sSQL, "CALL $1.$2($3)"), oConnection.Connection)
        End Sub

        Public WriteOnly Property Transaction As OleDbTransaction
            Set(value As OleDbTransaction)
                Command.Transaction = If(value Is Nothing, Nothing, value.Transaction)
            End Set
        End Property

        Public WriteOnly Property CommandTimeout As Integer
            Set(value As Integer)
                Command.CommandTimeout = value
            End Set
        End Property
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly Property SelectCommand As OleDbCommand

        Public Sub New(oCommand As OleDbCommand)
            SelectCommand = oCommand
        End Sub

        ''' <summary>
        ''' Each result set becomes a table of its own: sTable, then sTable1, sTable2 and so on.
        ''' </summary>
        Public Function Fill(oDataSet As DataSet, sTable As String) As Integer
            Return New MySqlDataAdapter(SelectCommand.Command).Fill(oDataSet, sTable)
        End Function
    End Class

End Namespace
