' Runs a stored procedure through OLE DB and returns its result set as a DataTable, with one
' overload that takes no parameters and one that takes an array of OleDbParameter. Each overload
' builds a command and an adapter on the connection from EvlavelConnection, opens a transaction at
' moIsolationLevel, fills a new table and commits. If anything fails from the transaction onward,
' the error goes to SetKHError and LogError, the objects are disposed, and the whole sequence runs
' once more on a connection requested after CloseConnection. A failure in that second attempt
' reaches the caller. After a successful fill, bKeepConnectionOpen decides whether the connection
' is closed and disposed or left open.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class KHData
    Implements IDisposable

    ''' <summary>
    ''' Execute a DataTable query against the Evlavel DB, using standard ADO.NET wrapped in transaction throughout.
    ''' </summary>
    ''' <param name="procedureName">String that holds the name of the SP to be executed</param>
    ''' <param name="bKeepConnectionOpen">Boolean value describing if the connection should be kept open</param>
    Public Function FillDataTable(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataTable
        ' Returns Nothing only when EvlavelConnection gives no connection. A failure while
        ' building the command or adapter is thrown at once; a failure from the transaction onward
        ' is retried once on a new connection.
        Dim oData As DataTable = Nothing
        Dim oDataAdapter As OleDbDataAdapter
        Dim oCommand As OleDbCommand

        Dim oConnection As OleDbConnection = EvlavelConnection()
        If oConnection Is Nothing Then
            Return Nothing
        End If

        oCommand = Nothing
        ' Command creation is outside the retry: a failure here is logged and rethrown to the
        ' caller with no second attempt.
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            ' StoredProcedure makes OLE DB treat procedureName as the name of a procedure to call
            ' rather than as SQL text.
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                oCommand.Dispose()
            Catch ex1 As Exception
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try
            Try
                ' LogError sits in its own Try so that a logging failure cannot replace ex, the
                ' exception that is rethrown.
                LogError(ex, procedureName)
            Catch
            End Try
            Throw ex
        End Try

        ' Cleared before the Try so the Catch can still reach it. If the constructor failed, that
        ' Dispose call throws, and the empty Catch swallows it.
        oDataAdapter = Nothing

        Try
            oDataAdapter = New OleDbDataAdapter
            ' Fill runs the procedure through SelectCommand, so the command must be attached
            ' before the transaction block.
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try
                LogError(ex, procedureName)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                oCommand.Dispose()
            Catch ex1 As Exception
            End Try
            Try
                oDataAdapter.Dispose()
            Catch ex1 As Exception
            End Try
            Throw ex
        End Try
        ' Any exception from here on lands in the bare Catch below, which starts the single retry.
        ' That covers a failure of BeginTransaction itself and the rethrow from the inner Catch.
        Try
            ' BeginTransaction needs an open connection, and this overload never calls Open, so a
            ' closed connection throws straight into the retry path. Using disposes the
            ' transaction after the inner Finally, whether it was committed or rolled back.
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    ' OLE DB refuses to run a command on a connection with a pending local
                    ' transaction unless the command's Transaction names that transaction. This
                    ' assignment must therefore come before Fill.
                    oDataAdapter.SelectCommand.Transaction = oTransaction
                    ' Replaces the mnCommandTimeout set when the command was built. For example,
                    ' with mnCommandTimeout at 30, Fill still waits up to 120 seconds.
                    oDataAdapter.SelectCommand.CommandTimeout = 120
                    ' AddWithKey makes Fill create missing columns along with primary key
                    ' information from the result's schema. Passthrough keeps source column names
                    ' unmapped, so the table carries the procedure's own column names.
                    oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                    oData = New DataTable
                    oDataAdapter.Fill(oData)
                    ' Commit runs only after Fill has read every row, so a failure partway through
                    ' leaves the transaction to the Rollback below.
                    oTransaction.Commit()
                Catch ex As Exception
                    ' Records the error, rolls back, and disposes the table, command, adapter and
                    ' connection, then rethrows. The rethrow is caught by the outer Catch, which
                    ' makes the second attempt.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        ' Rollback can fail on a broken connection. Its error is swallowed so that
                        ' the original ex is the one logged and rethrown.
                        oTransaction.Rollback()
                    Catch

                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try

                    Try
                        ' oData is still Nothing when the failure came before the table was
                        ' created. Dispose then throws, and the swallow keeps the cleanup going.
                        oData.Dispose()
                    Catch
                    End Try
                    oData = Nothing

                    Try
                        oCommand.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Try
                        oDataAdapter.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Try
                        ' On failure the connection is disposed whatever bKeepConnectionOpen says.
                        ' A failed attempt therefore never leaves it for reuse, and the retry asks
                        ' EvlavelConnection again.
                        oConnection.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Throw ex
                Finally
                    ' Finally runs both after success and after the inner Catch, so on failure the
                    ' command, adapter and connection get a second Dispose. Each call has its own
                    ' Try so a repeat cannot hide the original exception.
                    If bKeepConnectionOpen = False Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If

                    ' The command and adapter are released on every path because each call builds
                    ' new ones. Only the connection may outlive the call.
                    Try
                        oCommand.Dispose()
                    Catch
                    End Try
                    Try
                        oDataAdapter.Dispose()
                    Catch
                    End Try

                    ' This Dispose follows the Close above, so a connection kept open by a True
                    ' flag is neither closed nor disposed.
                    If bKeepConnectionOpen = False Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
            ' Reached only after a successful Commit, once the Finally has run. With
            ' bKeepConnectionOpen True the connection is still open here.
            Return oData

        Catch
            ' Second attempt: the failed connection is dropped through CloseConnection, whose own
            ' failure is ignored, and a new one is requested. The steps then repeat those above,
            ' but with no outer Catch.
            Try
                CloseConnection()
            Catch
            End Try
            oConnection = EvlavelConnection()
            If oConnection Is Nothing Then
                ' The first attempt's exception is dropped here. The caller gets Nothing, and the
                ' error is visible only through SetKHError or LogError, and only if the inner
                ' Catch ran.
                Return Nothing
            End If

            ' Command, adapter and transaction are all rebuilt on the new connection, because the
            ' first attempt's inner Catch disposed the earlier ones.
            oCommand = Nothing
            Try
                oCommand = New OleDbCommand(procedureName, oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.CommandTimeout = mnCommandTimeout
            Catch ex As Exception
                Try
                    oCommand.Dispose()
                Catch ex1 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
                End Try
                Try
                    LogError(ex, procedureName)
                Catch
                End Try
                Throw ex
            End Try

            oDataAdapter = Nothing

            Try
                oDataAdapter = New OleDbDataAdapter
                oDataAdapter.SelectCommand = oCommand
            Catch ex As Exception
                Try
                    LogError(ex, procedureName)
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                Try
                    oCommand.Dispose()
                Catch ex1 As Exception

                End Try
                Try
                    oDataAdapter.Dispose()
                Catch ex1 As Exception
                End Try
                Throw ex
            End Try
            ' No Try wraps this transaction, so an exception from BeginTransaction or from the
            ' Catch below leaves the method.
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    oDataAdapter.SelectCommand.Transaction = oTransaction
                    oDataAdapter.SelectCommand.CommandTimeout = 120
                    oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                    oData = New DataTable
                    oDataAdapter.Fill(oData)
                    oTransaction.Commit()
                Catch ex As Exception
                    ' Same cleanup as the first attempt, but this rethrow is final: there is no
                    ' third attempt.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch

                    End Try
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                    oData = Nothing
                    Try
                        oCommand.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Try
                        oDataAdapter.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Try
                        oConnection.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Throw ex
                Finally
                    ' Same closing rule as the first attempt: the connection stays open after
                    ' success unless bKeepConnectionOpen is False.
                    If bKeepConnectionOpen = False Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If
                    Try
                        oCommand.Dispose()
                    Catch
                    End Try
                    Try
                        oDataAdapter.Dispose()
                    Catch
                    End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using

            ' Holds the table from the second attempt, returned only when that attempt committed.
            Return oData
        End Try
    End Function
    ''' <summary>
    ''' Follows the parameterless overload step for step, except that it attaches the caller's
    ''' parameter array to the command and adds it to every LogError message through ListParameters.
    ''' Every cleanup path strips the parameters from the command so the same OleDbParameter objects
    ''' can be attached again, including to the retry command.
    ''' </summary>
    Public Function FillDataTable(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataTable
        Dim oData As DataTable = Nothing
        Dim oDataAdapter As OleDbDataAdapter
        Dim oCommand As OleDbCommand
        Dim oConnection As OleDbConnection = EvlavelConnection()
        If oConnection Is Nothing Then
            Return Nothing
        End If

        oCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception

            Try
                oCommand.Dispose()
            Catch ex1 As Exception
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try
            Try
                ' The log text has the form procedureName(...), with the output of ListParameters
                ' inside the parentheses.
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch
            End Try
            Throw ex
        End Try

        ' A Nothing array is allowed and leaves the command with no parameters. AddRange puts the
        ' caller's own objects on the command.
        If parameters IsNot Nothing Then
            oCommand.Parameters.AddRange(parameters)
        End If

        oDataAdapter = Nothing

        Try
            oDataAdapter = New OleDbDataAdapter
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch

            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            ' An OleDbParameter can belong to only one OleDbParameterCollection at a time, and
            ' adding it to a second throws ArgumentException. Removing the parameters here frees
            ' the caller's objects for a later call.
            Try
                If oCommand IsNot Nothing Then
                    If oCommand.Parameters IsNot Nothing Then
                        ' Removes index 0 until Count is 0. With three parameters the loop body
                        ' runs three times.
                        While oCommand.Parameters.Count > 0
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch

            End Try

            Try
                oCommand.Dispose()
            Catch ex1 As Exception
            End Try
            ' With oCommand set to Nothing, later cleanup skips the parameter loop through its
            ' IsNot Nothing check.
            oCommand = Nothing
            Try
                oDataAdapter.Dispose()
            Catch ex1 As Exception
            End Try
            Throw ex
        End Try
        ' BeginTransaction requires an open connection, so it is opened here if it came back
        ' closed. Open sits outside every Try, so its exception reaches the caller without a
        ' retry.
        If oConnection.State <> ConnectionState.Open Then
            oConnection.Open()
        End If

        Try
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    oDataAdapter.SelectCommand.Transaction = oTransaction
                    oDataAdapter.SelectCommand.CommandTimeout = 120
                    oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                    oData = New DataTable
                    oDataAdapter.Fill(oData)
                    oTransaction.Commit()
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch

                    End Try
                    Try
                        oData.Dispose()
                    Catch

                    End Try
                    oData = Nothing

                    ' Parameters are released before the connection is disposed, so the same array
                    ' can be added to the retry command.
                    Try
                        If oCommand IsNot Nothing Then
                            If oCommand.Parameters IsNot Nothing Then
                                While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch

                    End Try

                    Try
                        oCommand.Dispose()
                    Catch ex1 As Exception
                    End Try
                    ' With oCommand set to Nothing, the Finally skips its parameter loop, and its
                    ' Dispose call throws and is swallowed.
                    oCommand = Nothing
                    Try
                        oDataAdapter.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Try
                        oConnection.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Throw ex
                Finally
                    If bKeepConnectionOpen = False Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If

                    ' On success, this is where the parameters leave the command. That lets a
                    ' caller pass the same array to the next FillDataTable call.
                    Try
                        If oCommand IsNot Nothing Then
                            If oCommand.Parameters IsNot Nothing Then
                                While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch

                    End Try

                    Try
                        oCommand.Dispose()
                    Catch

                    End Try
                    oCommand = Nothing
                    Try
                        oDataAdapter.Dispose()
                    Catch

                    End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            oConnection.Dispose()
                        Catch

                        End Try
                    End If
                End Try
            End Using
            ' Returned after Commit and after the Finally's cleanup.
            Return oData
        Catch
            ' Second attempt, as in the first overload. A failure after this point is rethrown to
            ' the caller.
            Try
                CloseConnection()
            Catch
            End Try
            oConnection = EvlavelConnection()
            If oConnection Is Nothing Then
                Return Nothing
            End If

            ' This release matters when the first attempt failed at BeginTransaction, outside the
            ' inner Catch. oCommand then still holds the caller's parameters, and the AddRange
            ' below would throw because the old command still owns them.
            If oCommand IsNot Nothing Then
                If oCommand.Parameters IsNot Nothing Then
                    While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            End If

            oCommand = Nothing
            Try
                oCommand = New OleDbCommand(procedureName, oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.CommandTimeout = mnCommandTimeout
            Catch ex As Exception

                Try
                    oCommand.Dispose()
                Catch ex1 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
                End Try
                Try
                    LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                End Try
                Throw ex
            End Try

            ' The same caller objects are attached again, now to the new command.
            If parameters IsNot Nothing Then
                oCommand.Parameters.AddRange(parameters)
            End If

            oDataAdapter = Nothing

            Try
                oDataAdapter = New OleDbDataAdapter
                oDataAdapter.SelectCommand = oCommand
            Catch ex As Exception
                Try
                    LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                Try
                    If oCommand IsNot Nothing Then
                        If oCommand.Parameters IsNot Nothing Then
                            While oCommand.Parameters.Count > 0
                                oCommand.Parameters.RemoveAt(0)
                            End While
                        End If
                    End If
                Catch

                End Try
                Try
                    oCommand.Dispose()
                Catch ex1 As Exception
                End Try
                oCommand = Nothing
                Try
                    oDataAdapter.Dispose()
                Catch ex1 As Exception
                End Try
                Throw ex
            End Try
            ' Open is outside any Try here too, so its failure goes straight to the caller.
            If oConnection.State <> ConnectionState.Open Then
                oConnection.Open()
            End If

            ' No Try wraps this transaction, so a failure here is the method's final exception.
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    oDataAdapter.SelectCommand.Transaction = oTransaction
                    oDataAdapter.SelectCommand.CommandTimeout = 120
                    oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                    oData = New DataTable
                    oDataAdapter.Fill(oData)
                    oTransaction.Commit()
                Catch ex As Exception
                    ' Unlike the first attempt, this Catch leads to no retry; it only cleans up
                    ' and rethrows.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    Try
                        oData.Dispose()
                    Catch

                    End Try
                    oData = Nothing
                    Try
                        If oCommand IsNot Nothing Then
                            If oCommand.Parameters IsNot Nothing Then
                                While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch ex1 As Exception
                    End Try
                    oCommand = Nothing
                    Try
                        oDataAdapter.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Try
                        oConnection.Dispose()
                    Catch ex1 As Exception
                    End Try
                    ' Final rethrow. The caller's parameters have already been removed from the
                    ' command above.
                    Throw ex
                Finally
                    If bKeepConnectionOpen = False Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If
                    ' Runs on success and after the Catch. On failure oCommand is already Nothing,
                    ' so the loop is skipped.
                    Try
                        If oCommand IsNot Nothing Then
                            If oCommand.Parameters IsNot Nothing Then
                                While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch

                    End Try

                    Try
                        oCommand.Dispose()
                    Catch
                    End Try
                    oCommand = Nothing
                    Try
                        oDataAdapter.Dispose()
                    Catch

                    End Try
                    ' As before, the connection is disposed here only when bKeepConnectionOpen is
                    ' False.
                    If bKeepConnectionOpen = False Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
            ' Holds the table from the second attempt, returned only when that attempt committed.
            Return oData
        End Try
    End Function

End Class
