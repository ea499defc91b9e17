' Runs stored procedures through OleDb on a connection obtained from EvlavelConnection, either
' filling a DataSet from the result sets a procedure returns or reading a single scalar value
' inside a transaction. Each method builds a stored-procedure command, opens the connection only
' if it is not already open, and on its way out disposes the command (and adapter, where there is
' one). The bKeepConnectionOpen flag decides whether a successful call also closes and disposes
' the connection or leaves it open for the next call. Failures during the fill or the scalar call
' are recorded through SetKHError and LogError before an exception is rethrown, and ExecuteScalar
' makes one retry on a fresh connection when its first attempt fails.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb

Partial Public Class KHData
    Implements IDisposable

#Region " Data Retrieval Utilities "

    ''' <summary>
    ''' Fills a new DataSet from the stored procedure procedureName, binding the given parameters,
    ''' which may be Nothing. With bKeepConnectionOpen left at True the connection stays open after
    ''' the call; with False it is closed and disposed once the fill finishes.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(ByVal procedureName As String, ByVal parameters() As OleDbParameter, _
                                Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        Dim oDataSet As DataSet = Nothing
        Dim oDataAdapter As OleDbDataAdapter
        Dim oCommand As OleDbCommand

        ' When no connection is available the method returns Nothing instead of throwing, so
        ' callers must check the result for Nothing.
        Dim oConnection As OleDbConnection = EvlavelConnection()
        If oConnection Is Nothing Then Return Nothing

        oCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            ' This timeout is replaced before the fill runs, so it only applies if the command is
            ' executed elsewhere.
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            ' LogError and SetKHError here run only if this Dispose call itself throws, as it does
            ' when oCommand is still Nothing; either way the original ex is rethrown.
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try
                    LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                Catch ex_e As Exception
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() & vbCrLf & ex2.Message)
            End Try
            Throw (ex)
        End Try

        ' The caller's OleDbParameter objects themselves are added, and one parameter can belong
        ' to only one parameter collection, which is why each later exit path empties
        ' oCommand.Parameters before disposing the command.
        If parameters IsNot Nothing Then
            oCommand.Parameters.AddRange(parameters)
        End If

        oDataAdapter = Nothing
        Try
            oDataAdapter = New OleDbDataAdapter()
            ' Fill executes whatever SelectCommand holds, so the adapter runs the stored procedure
            ' built above.
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch ex_e As Exception
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbCrLf & ex.Message)
            ' Emptying the collection releases the caller's parameters so they can be added to
            ' another command later.
            Try
                If (oCommand IsNot Nothing) Then
                    If (oCommand.Parameters IsNot Nothing) Then
                        While (oCommand.Parameters.Count > 0)
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch ex_e As Exception
            End Try
            Try
                oCommand.Dispose()
            Catch ex_e As Exception
            End Try
            oCommand = Nothing
            Try
                oDataAdapter.Dispose()
            Catch ex_e As Exception
            End Try
            Throw (ex)
        End Try

        ' Open connection if necessary.
        If oConnection.State <> ConnectionState.Open Then
            ' Open sits outside any Try, so a failure to open reaches the caller directly, without
            ' SetKHError or LogError.
            oConnection.Open()
        End If

        Try
            ' The fill runs with a fixed 120-second timeout, so mnCommandTimeout set earlier does
            ' not govern this call.
            oDataAdapter.SelectCommand.CommandTimeout = 120
            ' AddWithKey brings key and schema information into each created table, and
            ' Passthrough keeps the source column and table names; Fill creates one DataTable per
            ' result set, named Table, Table1 and so on.
            oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

            oDataSet = New DataSet()

            oDataAdapter.Fill(oDataSet)

            ' Returning from inside Try still runs Finally, which detaches the parameters and
            ' disposes the command and adapter; the DataSet is disconnected, so it stays usable
            ' after that.
            Return (oDataSet)

        Catch ex As Exception
            ' On a fill failure the partly filled DataSet is discarded and the connection is
            ' disposed regardless of bKeepConnectionOpen before ex is rethrown.
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbCrLf & ex.Message)
            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch ex_e As Exception
            End Try
            Try
                oDataSet.Dispose()
            Catch ex_e As Exception
            End Try
            oDataSet = Nothing
            Try
                If (oCommand IsNot Nothing) Then
                    If (oCommand.Parameters IsNot Nothing) Then
                        While (oCommand.Parameters.Count > 0)
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch ex_e As Exception
            End Try
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
            End Try
            ' Finally still runs after the Throw below; with oCommand now Nothing its parameter
            ' loop is skipped.
            oCommand = Nothing
            Try
                oDataAdapter.Dispose()
            Catch ex_e As Exception
            End Try
            Try
                oConnection.Dispose()
            Catch ex_e As Exception
            End Try
            Throw (ex)
        Finally
            ' Finally runs on both success and failure; the connection is closed only when the
            ' caller asked not to keep it open.
            If (bKeepConnectionOpen = False) Then
                Try
                    ' Close the connection.
                    If oConnection.State = ConnectionState.Open Then
                        oConnection.Close()
                    End If
                Catch ex_e As Exception
                End Try
            End If
            Try
                If (oCommand IsNot Nothing) Then
                    If (oCommand.Parameters IsNot Nothing) Then
                        While (oCommand.Parameters.Count > 0)
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch ex_e As Exception
            End Try
            Try
                oCommand.Dispose()
            Catch ex_e As Exception
            End Try
            oCommand = Nothing
            Try
                oDataAdapter.Dispose()
            Catch ex_e As Exception
            End Try
            ' With the default True the connection is neither closed nor disposed, so it remains
            ' open for the class's next call.
            If (bKeepConnectionOpen = False) Then
                Try
                    oConnection.Dispose()
                Catch ex_e As Exception
                End Try
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the overload above, except that the caller supplies the timeout and
    ''' bKeepConnectionOpen has no default. nTimeout is set when the command is built and again
    ''' before the fill, so it is the timeout in effect: for example nTimeout = 300 gives the
    ''' procedure 300 seconds.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(ByVal procedureName As String, ByVal parameters() As OleDbParameter, _
                            ByVal bKeepConnectionOpen As Boolean, ByVal nTimeout As Integer) As DataSet

        Dim oDataSet As DataSet = Nothing
        Dim oDataAdapter As OleDbDataAdapter
        Dim oCommand As OleDbCommand

        Dim oConnection As OleDbConnection = EvlavelConnection()
        ' As above, a missing connection yields Nothing rather than an exception.
        If oConnection Is Nothing Then Return Nothing

        oCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = nTimeout
        Catch ex As Exception
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try
                    LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                Catch ex_e As Exception
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() & vbCrLf & ex2.Message)
            End Try
            Throw (ex)
        End Try

        If parameters IsNot Nothing Then
            ' The caller's parameters are attached here and detached again on every exit path
            ' below.
            oCommand.Parameters.AddRange(parameters)
        End If

        oDataAdapter = Nothing
        Try
            oDataAdapter = New OleDbDataAdapter()
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch ex_e As Exception
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbCrLf & ex.Message)
            Try
                If (oCommand IsNot Nothing) Then
                    If (oCommand.Parameters IsNot Nothing) Then
                        While (oCommand.Parameters.Count > 0)
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch ex_e As Exception
            End Try
            Try
                oCommand.Dispose()
            Catch ex_e As Exception
            End Try
            oCommand = Nothing
            Try
                oDataAdapter.Dispose()
            Catch ex_e As Exception
            End Try
            Throw (ex)
        End Try

        ' Open connection if necessary.
        If oConnection.State <> ConnectionState.Open Then
            ' Open is outside any Try, so its failure propagates without logging.
            oConnection.Open()
        End If

        Try
            ' This overload reapplies nTimeout here instead of a fixed 120.
            oDataAdapter.SelectCommand.CommandTimeout = nTimeout
            oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

            oDataSet = New DataSet()

            oDataAdapter.Fill(oDataSet)

            Return (oDataSet)

        Catch ex As Exception
            ' The connection is disposed in this path whatever bKeepConnectionOpen says, and ex is
            ' rethrown after cleanup.
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbCrLf & ex.Message)
            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch ex_e As Exception
            End Try
            Try
                oDataSet.Dispose()
            Catch ex_e As Exception
            End Try
            oDataSet = Nothing
            Try
                If (oCommand IsNot Nothing) Then
                    If (oCommand.Parameters IsNot Nothing) Then
                        While (oCommand.Parameters.Count > 0)
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch ex_e As Exception
            End Try
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
            End Try
            oCommand = Nothing
            Try
                oDataAdapter.Dispose()
            Catch ex_e As Exception
            End Try
            Try
                oConnection.Dispose()
            Catch ex_e As Exception
            End Try
            Throw (ex)
        Finally
            ' The connection is closed and later disposed only when bKeepConnectionOpen is False.
            If (bKeepConnectionOpen = False) Then
                Try
                    ' Close the connection.
                    If oConnection.State = ConnectionState.Open Then
                        oConnection.Close()
                    End If
                Catch ex_e As Exception
                End Try
            End If
            ' Emptying the collection frees the caller's parameters for reuse in another command.
            Try
                If (oCommand IsNot Nothing) Then
                    If (oCommand.Parameters IsNot Nothing) Then
                        While (oCommand.Parameters.Count > 0)
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch ex_e As Exception
            End Try
            Try
                oCommand.Dispose()
            Catch ex_e As Exception
            End Try
            oCommand = Nothing
            Try
                oDataAdapter.Dispose()
            Catch ex_e As Exception
            End Try
            If (bKeepConnectionOpen = False) Then
                Try
                    oConnection.Dispose()
                Catch ex_e As Exception
                End Try
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs the parameterless stored procedure procedureName in a transaction at moIsolationLevel
    ''' and returns the first column of the first row, Nothing for an empty result or a missing
    ''' connection, and DBNull.Value for a database NULL.
    ''' </summary>
    Public Overloads Function ExecuteScalar(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

        Dim oCommand As OleDbCommand

        Dim oConnection As OleDbConnection = EvlavelConnection()
        If oConnection Is Nothing Then Return Nothing

        oCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try
                    ' Only procedureName is logged, since this method binds no parameters.
                    LogError(ex2, procedureName)
                Catch ex_e As Exception
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() & vbCrLf & ex2.Message)
            End Try
            Throw (ex)
        End Try

        ' Open connection if necessary.
        If oConnection.State <> ConnectionState.Open Then
            oConnection.Open()
        End If

        Try

            ' Using disposes the transaction when the block ends; the inner Finally runs before
            ' that disposal.
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)

                Try
                    oCommand.Transaction = oTransaction

                    Dim oReturn As Object = oCommand.ExecuteScalar()
                    ' Commit follows the read, so a failure in either step goes to the Catch below
                    ' and the work is rolled back.
                    oTransaction.Commit()

                    Return (oReturn)
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbCrLf & ex.Message)
                    Try
                        ' A failed Rollback is swallowed so that ex stays the exception rethrown.
                        oTransaction.Rollback()
                    Catch ex_ As Exception
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch ex_ As Exception
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch ex_ As Exception
                    End Try
                    Try
                        ' The connection is disposed here whatever bKeepConnectionOpen says,
                        ' because the retry below works on a new one.
                        oConnection.Dispose()
                    Catch ex_ As Exception
                    End Try
                    ' This rethrow does not reach the caller: the outer Catch catches it and
                    ' starts a second attempt.
                    Throw (ex)
                Finally
                    If (bKeepConnectionOpen = False) Then
                        Try
                            ' Close the connection.
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch ex_e As Exception
                        End Try
                    End If
                    ' The command is always disposed; the connection is closed and disposed only
                    ' when bKeepConnectionOpen is False.
                    Try
                        oCommand.Dispose()
                    Catch ex_e As Exception
                    End Try
                    If (bKeepConnectionOpen = False) Then
                        Try
                            oConnection.Dispose()
                        Catch ex_e As Exception
                        End Try
                    End If
                End Try

            End Using

        Catch ex As Exception

            ' The outer Catch handles any failure of the first attempt, including
            ' BeginTransaction, by calling CloseConnection and repeating the whole sequence once;
            ' the procedure can therefore run twice, the first run rolled back if Rollback
            ' succeeded.
            Try
                CloseConnection()
            Catch ex_ As Exception
            End Try

            ' If the second EvlavelConnection call yields Nothing the method returns Nothing and
            ' the first failure is not rethrown, though SetKHError has already recorded it.
            oConnection = EvlavelConnection()
            If oConnection Is Nothing Then Return Nothing

            oCommand = Nothing
            Try
                oCommand = New OleDbCommand(procedureName, oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.CommandTimeout = mnCommandTimeout
            Catch ex_ As Exception
                Try
                    oCommand.Dispose()
                Catch ex_e As Exception
                    Try
                        LogError(ex_e, procedureName)
                    Catch ex_f As Exception
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, ex_e.ToString() & vbCrLf & ex_e.Message)
                End Try
                ' A failure while rebuilding the command on the retry goes straight to the caller.
                Throw (ex_)
            End Try

            ' Open connection if necessary.
            If oConnection.State <> ConnectionState.Open Then
                ' Open is outside any Try here as well, so its failure propagates directly.
                oConnection.Open()
            End If

            ' The retry has no enclosing handler, so at most two attempts are made and a second
            ' failure is recorded, logged and rethrown to the caller.
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)

                Try
                    oCommand.Transaction = oTransaction

                    Dim oReturn As Object = oCommand.ExecuteScalar()
                    oTransaction.Commit()

                    Return (oReturn)
                Catch ex2 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() & vbCrLf & ex2.Message)
                    Try
                        oTransaction.Rollback()
                    Catch ex_ As Exception
                    End Try
                    Try
                        LogError(ex2, procedureName)
                    Catch ex_ As Exception
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch ex_ As Exception
                    End Try
                    Try
                        ' The connection is disposed before ex2 is rethrown, matching the first
                        ' attempt's failure path.
                        oConnection.Dispose()
                    Catch ex_ As Exception
                    End Try
                    Throw (ex2)
                Finally
                    ' Same cleanup as the first attempt: the command is always disposed, and the
                    ' connection is closed and disposed only when bKeepConnectionOpen is False.
                    If (bKeepConnectionOpen = False) Then
                        Try
                            ' Close the connection.
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch ex_e As Exception
                        End Try
                    End If
                    Try
                        oCommand.Dispose()
                    Catch ex_e As Exception
                    End Try
                    If (bKeepConnectionOpen = False) Then
                        Try
                            oConnection.Dispose()
                        Catch ex_e As Exception
                        End Try
                    End If
                End Try

            End Using

        End Try

    End Function

#End Region

End Class
