Imports System.Data.OleDb
Imports System.Reflection

' The tests share the database and IManageHandler's answers, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes the rows that a test needs, its values as parameters @p0, @p1 and so on, and sets
''' IManageHandler's kept answers back to those of a new process.
''' </summary>
Friend Module TestData

    Friend Sub Run(sSQL As String, ParamArray oValues As Object())
        Using oData As New EvlavelData.KHData
            oData.FillDataSetWithoutTransaction(sSQL, oValues.Select(Function(oValue, n) New OleDbParameter("@p" & n, OleDbType.VarChar, 0) With {.Value = oValue}).ToArray(), False)
        End Using
    End Sub

    ''' <summary>
    ''' With no names, every kept answer is forgotten.
    ''' </summary>
    Friend Sub ResetIManageHandler(ParamArray sFields As String())
        For Each oField As FieldInfo In GetType(IManageHandler).GetFields(BindingFlags.NonPublic Or BindingFlags.Static)
            If sFields.Length = 0 OrElse sFields.Contains(oField.Name) Then oField.SetValue(Nothing, If(oField.FieldType Is GetType(Integer), CObj(0), Nothing))
        Next
    End Sub

    Friend Sub SetIManageConfig(nActive As Integer, sServer As String, Optional sDatabase As String = "TESTDB")
        Run("DELETE FROM IManageConfig")
        Run("INSERT INTO IManageConfig VALUES (@p0, @p1, @p2, @p3)", nActive, sDatabase, sServer, String.Empty)
        ResetIManageHandler()
    End Sub

End Module
