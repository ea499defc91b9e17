' Runs stored procedures and raw SQL text against an OLE DB connection from EvlavelConnection(),
' each inside a transaction at moIsolationLevel with the timeout mnCommandTimeout. ExecuteScalar
' returns the first cell of the result, while ExecuteNonQuery and ExecuteStatement return the
' affected-row count. All three follow the same sequence: build the command, open the connection
' if needed, begin a transaction, execute and commit. On failure each records the error through
' SetKHError and LogError, rolls back, and disposes the command and connection, then calls
' CloseConnection and repeats the whole sequence once on a new connection. bKeepConnectionOpen
' decides whether a run closes and disposes the connection on its way out.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb

Partial Public Class KHData
    Implements IDisposable

#Region "   ExecuteScalar"

    ''' <summary>
    ''' Runs a stored procedure in its own transaction at moIsolationLevel and returns the first
    ''' column of the first row. It also returns Nothing when EvlavelConnection() gives no
    ''' connection, so callers cannot tell that case from a procedure that returned no rows.
    ''' </summary>
    Public Overloads Function ExecuteScalar(ByVal procedureName As String, ByVal parameters As OleDbParameter(), Optional ByVal bKeepConnectionOpen As Boolean = True) As Object
        ' A Nothing connection ends the call before any command exists, so no error is recorded
        ' through SetKHError or LogError for that case.
        Dim connection As System.Data.OleDb.OleDbConnection = EvlavelConnection()
        Dim command As OleDbCommand
        If connection Is Nothing Then Return Nothing

        command = Nothing

        ' Building the command sits in its own Try, outside the retrying block below, so a failure
        ' here reaches the caller directly and is never retried.
        Try
            command = New OleDbCommand(procedureName, connection)
            command.CommandType = CommandType.StoredProcedure
            command.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            Try
                command.Dispose()
            Catch exEx As System.Exception
                Try
                    LogError(exEx, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, exEx.ToString & vbCrLf & exEx.Message)
            End Try
            ' The exception from building the command is the one rethrown, not any exception
            ' raised by the cleanup above it.
            Throw ex
        End Try

        ' Opening happens outside the retrying Try, so a connection that cannot be opened fails
        ' the call at once with no second attempt.
        If connection.State <> ConnectionState.Open Then connection.Open()

        Try
            ' BeginTransaction is inside the outer Try, so a failure to start a transaction also
            ' leads to the retry. Leaving the Using block without a Commit rolls the transaction
            ' back when it is disposed.
            Using transaction As OleDbTransaction = connection.BeginTransaction(moIsolationLevel)
                Try
                    ' Parameters are attached only after the transaction exists. A Nothing array
                    ' runs the procedure with no parameters.
                    If parameters IsNot Nothing Then command.Parameters.AddRange(parameters)
                    command.Transaction = transaction
                    ' Assigning to the function name sets the return value.
                    ' OleDbCommand.ExecuteScalar gives Nothing for an empty result set and
                    ' DBNull.Value when the first cell is null.
                    ExecuteScalar = command.ExecuteScalar()
                    transaction.Commit()
                Catch ex As System.Exception
                    ' The error is recorded first. The rollback, logging and cleanup that follow
                    ' each swallow their own failures, so the exception rethrown at the end is
                    ' always this one.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    Try
                        ' An OleDbParameter can belong to only one OleDbParameterCollection at a
                        ' time. The caller's parameters are detached here so the retry can add the
                        ' same array to its new command without an exception.
                        If command IsNot Nothing AndAlso command.Parameters IsNot Nothing Then
                            While command.Parameters.Count > 0
                                command.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    command = Nothing
                    ' On failure the connection is disposed whatever bKeepConnectionOpen says, so
                    ' the retry always asks EvlavelConnection() for a connection again.
                    Try
                        connection.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Throw ex
                Finally
                    ' With bKeepConnectionOpen False the connection is closed on every exit from
                    ' this block, on success or failure. With True it stays open after a
                    ' successful run.
                    If Not bKeepConnectionOpen Then
                        Try
                            If connection.State = ConnectionState.Open Then connection.Close()
                        Catch
                        End Try
                    End If
                    ' On success the caller's parameters are released from the command here, so
                    ' the same array can be passed to a later call.
                    Try
                        If command IsNot Nothing AndAlso command.Parameters IsNot Nothing Then
                            While command.Parameters.Count > 0
                                command.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    ' Setting command to Nothing means the retry path sees a live command only
                    ' when the failure came before this block ran.
                    command = Nothing
                    If Not bKeepConnectionOpen Then
                        Try
                            connection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        Catch

            ' Any failure of the first attempt lands here, including the exception rethrown from
            ' the inner block, and the whole call is retried once on a connection from
            ' EvlavelConnection(). Failures of the retry are not caught and reach the caller, so
            ' LogError and SetKHError can record the same call twice.
            Try
                ' Any error from CloseConnection is ignored and the retry goes ahead.
                CloseConnection()
            Catch

            End Try

            ' For example, if the first run times out, it is rolled back, its connection is
            ' disposed, and control lands here. A second connection is fetched and the procedure
            ' runs again with the same parameters and timeout.
            connection = EvlavelConnection()
            If connection Is Nothing Then
                Return Nothing
            End If

            ' A command is still set here only when the first attempt failed before its inner Try,
            ' for example in BeginTransaction. Emptying its collection keeps the caller's
            ' parameters free to join the new command.
            If command IsNot Nothing AndAlso command.Parameters IsNot Nothing Then
                While command.Parameters.Count > 0
                    command.Parameters.RemoveAt(0)
                End While
            End If

            command = Nothing

            Try
                ' The retry builds a new command because the first one has been disposed or
                ' belongs to the abandoned connection.
                command = New OleDbCommand(procedureName, connection)
                command.CommandType = CommandType.StoredProcedure
                command.CommandTimeout = mnCommandTimeout
            Catch ex As System.Exception
                Try
                    command.Dispose()
                Catch exEx As System.Exception
                    Try
                        LogError(exEx, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exEx.ToString & vbCrLf & exEx.Message)
                End Try
                Throw ex
            End Try

            ' The new connection may arrive closed, so it is opened before its transaction starts.
            If connection.State <> ConnectionState.Open Then connection.Open()

            ' This second Using has no enclosing Catch. After its own cleanup, any failure here
            ' propagates to the caller.
            Using transaction As OleDbTransaction = connection.BeginTransaction(moIsolationLevel)
                Try
                    If parameters IsNot Nothing Then command.Parameters.AddRange(parameters)
                    command.Transaction = transaction
                    ' The retry's result becomes the return value in the same way as on the first
                    ' attempt.
                    ExecuteScalar = command.ExecuteScalar()
                    transaction.Commit()
                Catch ex As System.Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    Try
                        If command IsNot Nothing AndAlso command.Parameters IsNot Nothing Then
                            While command.Parameters.Count > 0
                                command.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    command = Nothing
                    Try
                        ' As on the first attempt, a failure disposes this connection even when
                        ' bKeepConnectionOpen is True.
                        connection.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Throw ex
                Finally
                    If Not bKeepConnectionOpen Then
                        Try
                            If connection.State = ConnectionState.Open Then connection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        If command IsNot Nothing AndAlso command.Parameters IsNot Nothing Then
                            While command.Parameters.Count > 0
                                command.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    command = Nothing
                    ' With bKeepConnectionOpen False the connection is disposed after the close
                    ' above. A later call then depends on EvlavelConnection() supplying a usable
                    ' connection.
                    If Not bKeepConnectionOpen Then
                        Try
                            connection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Try

    End Function

#End Region

#Region "   ExecuteNonQuery"

    ''' <summary>
    ''' Updates the database.
    ''' </summary>
    ''' <param name="procedureName">Name of procedure to update database query.</param>
    ''' <returns>Respective number of rows affected</returns>
    ''' <remarks>Use parameters if necessary.</remarks>
    Public Overloads Function ExecuteNonQuery(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer
        ' Follows the same flow as ExecuteScalar but binds no parameters, so only procedures that
        ' take no arguments can run through it. A return of -1 marks a missing connection.
        Dim connection As System.Data.OleDb.OleDbConnection = EvlavelConnection()
        Dim command As OleDbCommand
        If connection Is Nothing Then Return -1

        command = Nothing

        Try
            command = New OleDbCommand(procedureName, connection)
            command.CommandType = CommandType.StoredProcedure
            ' The timeout is applied to the command before execution, and the retry below uses the
            ' same value again.
            command.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            Try
                command.Dispose()
            Catch exEx As System.Exception
                Try
                    LogError(exEx, procedureName)
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, exEx.ToString & vbCrLf & exEx.Message)
            End Try
            Throw ex
        End Try

        ' As in ExecuteScalar, an Open failure is outside the retrying Try and goes straight to
        ' the caller.
        If connection.State <> ConnectionState.Open Then connection.Open()

        Try
            Using transaction As OleDbTransaction = connection.BeginTransaction(moIsolationLevel)
                Try
                    command.Transaction = transaction
                    ' OleDbCommand.ExecuteNonQuery returns the affected-row count, or -1 for
                    ' statements that change no rows. A -1 return therefore does not by itself
                    ' mean EvlavelConnection() failed.
                    ExecuteNonQuery = command.ExecuteNonQuery()
                    transaction.Commit()
                Catch ex As System.Exception
                    ' The error is recorded before the rollback, and the cleanup failures below
                    ' are swallowed so this exception is the one rethrown.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Try
                        ' On failure the connection is disposed regardless of bKeepConnectionOpen.
                        ' The retry therefore always requests a new one.
                        connection.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Throw ex
                Finally
                    ' This cleanup runs after a commit as well as after the rethrow above.
                    ' Disposing the command a second time on the failure path is harmless because
                    ' each step has its own Try.
                    If Not bKeepConnectionOpen Then
                        Try
                            If connection.State = ConnectionState.Open Then connection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            connection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        Catch

            Try
                ' This is reached after any failure of the first attempt's transaction block, and
                ' the whole procedure is run once more.
                CloseConnection()
            Catch

            End Try

            ' A Nothing connection on the retry returns -1 without recording an error.
            connection = EvlavelConnection()
            If connection Is Nothing Then
                Return -1
            End If

            command = Nothing

            Try
                command = New OleDbCommand(procedureName, connection)
                command.CommandType = CommandType.StoredProcedure
                command.CommandTimeout = mnCommandTimeout
            Catch ex As System.Exception
                Try
                    command.Dispose()
                Catch exEx As System.Exception
                    Try
                        LogError(exEx, procedureName)
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exEx.ToString & vbCrLf & exEx.Message)
                End Try
                Throw ex
            End Try

            If connection.State <> ConnectionState.Open Then connection.Open()

            ' Failures of the second attempt are not caught here. LogError and SetKHError may
            ' therefore record the same procedure twice, once per attempt.
            Using transaction As OleDbTransaction = connection.BeginTransaction(moIsolationLevel)
                Try
                    command.Transaction = transaction
                    ' The return value comes only from a run whose commit was reached.
                    ExecuteNonQuery = command.ExecuteNonQuery()
                    transaction.Commit()
                Catch ex As System.Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Try
                        connection.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Throw ex
                Finally
                    If Not bKeepConnectionOpen Then
                        Try
                            If connection.State = ConnectionState.Open Then connection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            connection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Try

    End Function

    ''' <summary>
    ''' Runs sStatement as command text rather than a stored procedure, because CommandType keeps
    ''' its default of Text. Otherwise it mirrors ExecuteNonQuery, including the -1 return when no
    ''' connection is available and the single retry.
    ''' </summary>
    Public Overloads Function ExecuteStatement(ByVal sStatement As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer
        Dim connection As System.Data.OleDb.OleDbConnection = EvlavelConnection()
        Dim command As OleDbCommand
        If connection Is Nothing Then Return -1

        command = Nothing

        Try
            ' No parameters are bound, so any values the statement needs must already be written
            ' into sStatement.
            command = New OleDbCommand(sStatement, connection)
            command.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            Try
                command.Dispose()
            Catch exEx As System.Exception
                Try
                    ' The full statement text is passed to LogError as the context of the failure.
                    LogError(exEx, sStatement)
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, exEx.ToString & vbCrLf & exEx.Message)
            End Try
            Throw ex
        End Try

        ' As in the other methods, an Open failure reaches the caller without a retry.
        If connection.State <> ConnectionState.Open Then connection.Open()

        Try
            Using transaction As OleDbTransaction = connection.BeginTransaction(moIsolationLevel)
                Try
                    command.Transaction = transaction
                    ' The statement runs through ExecuteNonQuery, so a SELECT given here returns
                    ' -1 rather than rows.
                    ExecuteStatement = command.ExecuteNonQuery()
                    transaction.Commit()
                Catch ex As System.Exception
                    ' The error is recorded before the rollback. The cleanup failures below are
                    ' swallowed so this exception is the one rethrown and caught by the outer
                    ' Catch.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, sStatement)
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Try
                        connection.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Throw ex
                Finally
                    ' With bKeepConnectionOpen False the connection is closed and then disposed
                    ' after every run, successful or not.
                    If Not bKeepConnectionOpen Then
                        Try
                            If connection.State = ConnectionState.Open Then connection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            connection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        Catch

            Try
                ' Any failure of the first attempt, including the rethrow above, leads here.
                ' CloseConnection errors are ignored.
                CloseConnection()
            Catch

            End Try

            ' The retry fetches a new connection, because the failed one was disposed inside the
            ' inner Catch.
            connection = EvlavelConnection()
            If connection Is Nothing Then
                Return -1
            End If

            command = Nothing

            Try
                ' The command is rebuilt on the new connection with the same text and timeout.
                command = New OleDbCommand(sStatement, connection)
                command.CommandTimeout = mnCommandTimeout
            Catch ex As System.Exception
                Try
                    command.Dispose()
                Catch exEx As System.Exception
                    Try
                        LogError(exEx, sStatement)
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exEx.ToString & vbCrLf & exEx.Message)
                End Try
                Throw ex
            End Try


            Using transaction As OleDbTransaction = connection.BeginTransaction(moIsolationLevel)
                Try
                    command.Transaction = transaction
                    ' The retry's row count becomes the return value only if its commit is
                    ' reached.
                    ExecuteStatement = command.ExecuteNonQuery()
                    transaction.Commit()
                Catch ex As System.Exception
                    ' Failures of this second attempt are recorded again and then propagate to the
                    ' caller.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, sStatement)
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Try
                        connection.Dispose()
                    Catch exEx As System.Exception
                    End Try
                    Throw ex
                Finally
                    ' The same closing rule as on the first attempt applies to the retry's
                    ' connection.
                    If Not bKeepConnectionOpen Then
                        Try
                            If connection.State = ConnectionState.Open Then connection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            connection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Try

    End Function

#End Region

End Class
