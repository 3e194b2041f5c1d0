Imports System.Data.OleDb
Imports EvlavelData

Friend Class SharedGlobals

    ''' <summary>
    ''' Fills and returns a DataSet holding one table named "dataset", under a read-uncommitted
    ''' transaction. It returns Nothing when there is no connection or it is not open. If an attempt
    ''' throws, it rolls back, closes the connection, builds a fresh KHData and retries, for up to
    ''' three attempts in all before returning Nothing.
    ''' </summary>
    Public Shared Function GetDataSet(sql As String) As DataSet
        Dim oTrans As OleDbTransaction = Nothing
        Dim oData As New KHData

        Try
            ' Each setup call has its own Try, so a failure in one still lets the rest run.
            oData.ApplicationName("KHDesktop_OfficeAddin")
        Catch
        End Try

        Try
            oData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
        Catch
        End Try

        Try
            If oData.EvlavelConnection Is Nothing Then
                Return Nothing
            End If

            ' A connection that reports not open runs no query and falls through to Return
            ' Nothing.
            If oData.ConnectionIsOpen = True Then
	Try
		oData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
	Catch
	End Try
	Try
		' If BeginTransaction fails, oTrans stays Nothing and the command runs without a
		' transaction. The commit step checks for that case.
		oTrans = oData.EvlavelConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
	Catch ex As Exception

	End Try
	Try
                    Dim oDataSet As New DataSet
                    Dim sqlCommand As OleDbCommand = New OleDbCommand(sql, oData.EvlavelConnection)
                    Dim oDA As New OleDbDataAdapter(sqlCommand)

                    oDA.SelectCommand.Transaction = oTrans
                    ' Each fill may wait up to 20 seconds, and the retries below can repeat that
                    ' wait.
                    oDA.SelectCommand.CommandTimeout = 20
                    oDA.Fill(oDataSet, "dataset")
		Try
			If oTrans Is Nothing = False Then
				' A failed commit is swallowed; the rows are already in oDataSet, so it is still
				' returned.
				oTrans.Commit()
				oTrans.Dispose()
				oTrans = Nothing
			End If
		Catch
		End Try
		Return oDataSet
	Catch
		Try
			If oTrans Is Nothing = False Then
				oTrans.Rollback()
				oTrans.Dispose()
				oTrans = Nothing
			End If
		Catch
		End Try
		Try
			oData.CloseConnection()
		Catch
		End Try
                    'this will rebuild all connections
                    oData = New KHData
                    Try
                        oData.ApplicationName("KHDesktop_OfficeAddin")
                    Catch
                    End Try
                    Try
                        oData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                    Catch
                    End Try
                    Try
			' This second attempt skips the null and open checks. Any exception from it goes to
			' the outer Catch, which rebuilds the data object again.
			oTrans = oData.EvlavelConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
		Catch ex As Exception

		End Try
                    Dim oDataSet As New DataSet
                    Dim sqlCommand As OleDbCommand = New OleDbCommand(sql, oData.EvlavelConnection)

                    Dim oDA As New OleDbDataAdapter(sqlCommand)
                    oDA.SelectCommand.Transaction = oTrans
                    oDA.SelectCommand.CommandTimeout = 20
                    oDA.Fill(oDataSet, "dataset")
                    Try
                        If oTrans Is Nothing = False Then
                            oTrans.Commit()
                            oTrans.Dispose()
                            oTrans = Nothing
                        End If
                    Catch
                    End Try
                    Return oDataSet

                End Try
            End If

            Return Nothing
        Catch ex As Exception

            ' Final fallback: roll back whatever transaction the failed attempt opened, then
            ' rebuild and retry once with the null and open checks restored.
            Try
                If oTrans Is Nothing = False Then
                    oTrans.Rollback()
                    oTrans.Dispose()
                    oTrans = Nothing
                End If
            Catch
            End Try
            Try
                oData.CloseConnection()
            Catch
            End Try
            'this will rebuild all connections
            Try

                oData = New KHData
                Try
                    oData.ApplicationName("KHDesktop_OfficeAddin")
                Catch
                End Try
                Try
                    oData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                Catch
                End Try
                If oData.EvlavelConnection Is Nothing Then
                    Return Nothing
                End If
                If oData.ConnectionIsOpen = True Then
                    Try
			oTrans = oData.EvlavelConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
		Catch
		End Try
                    Dim oDataSet As New DataSet
                    Dim sqlCommand As OleDbCommand = New OleDbCommand(sql, oData.EvlavelConnection)
                    Dim oDA As New OleDbDataAdapter(sqlCommand)

                    oDA.SelectCommand.Transaction = oTrans
                    oDA.SelectCommand.CommandTimeout = 20
                    oDA.Fill(oDataSet, "dataset")
                    Try
                        If oTrans Is Nothing = False Then
                            oTrans.Commit()
                            oTrans.Dispose()
                            oTrans = Nothing
                        End If
                    Catch
                    End Try
                    Return oDataSet
                End If
                ' A rebuilt connection that is not open gives Nothing rather than another attempt.
                Return Nothing
            Catch ex2 As Exception
                Try
                    If oTrans Is Nothing = False Then
                        oTrans.Rollback()
                        oTrans.Dispose()
                        oTrans = Nothing
                    End If
                Catch
                End Try
                ' Reached when the third attempt also throws; the caller only sees Nothing.
                Return Nothing
            End Try
        Finally
            ' Runs on every exit, including successful returns, and calls CloseConnection on
            ' whichever KHData instance oData holds last. The returned DataSet is a disconnected
            ' copy, so it stays usable afterwards.
            oData.CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' A single permit, so at most one ExecuteQueryStayConnected body runs at a time across all
    ''' threads. Other callers block in Wait until it is released.
    ''' </summary>
    Private Shared ReadOnly semaphoreSlim As New System.Threading.SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Runs a statement through RunSQLCommand and reports success as a Boolean. When an exception
    ''' is thrown, it closes the connection, builds a fresh KHData and tries once more. Unlike
    ''' GetDataSet, it does not call CloseConnection on the success path.
    ''' </summary>
    Public Shared Function ExecuteQueryStayConnected(sql As String) As Boolean
        Dim oData As New KHData

        Try
            oData.ApplicationName("KHDesktop_OfficeAddin")
        Catch
        End Try

        Try
            oData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
        Catch
        End Try

        ' Held until the Finally below, so one query runs at a time.
        semaphoreSlim.Wait()
        ' Wait sits outside the Try, so the Release in Finally only runs after the permit was
        ' actually taken.
        Try
            If oData.EvlavelConnection Is Nothing Then
                Return False
            End If

            If oData.ConnectionIsOpen Then
                ' A False from RunSQLCommand is returned directly with no retry; only a thrown
                ' exception leads to the rebuild below.
                If Not oData.RunSQLCommand(sql) Then
                    Return False 'fail
                End If
                Return True 'success
            Else
                Return False 'fail
            End If
        Catch ex As Exception
            Try
                oData.CloseConnection()
            Catch
            End Try
            'this will rebuild all connections
            Try
                ' The fresh instance replaces oData for the retry.
                oData = New KHData
                Try
                    oData.ApplicationName("KHDesktop_OfficeAddin")
                Catch
                End Try
                Try
                    oData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                Catch
                End Try

                If oData.EvlavelConnection Is Nothing Then
                    Return False 'fail
                End If

                If oData.ConnectionIsOpen Then
                    If Not oData.RunSQLCommand(sql) Then
                        Return False 'fail
                    End If
                    Return True 'success

                Else
                    Return False 'fail
                End If
            Catch ex2 As Exception
                ' A failure during the retry is reported as False instead of being rethrown.
                Return False 'fail
            End Try
        Finally
            'the connection will have to remain open until the calling procedure complets its processing!
            semaphoreSlim.Release()
        End Try
    End Function

    Public Shared Sub DummySub()
    End Sub

End Class
