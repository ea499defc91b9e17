' Fills DataSet objects by running stored procedures over the OLE DB connection supplied by
' EvlavelConnection, as part of the partial KHData class. FillDataSet builds a stored-procedure
' command and adapter, opens the connection if needed, and fills inside a transaction at
' moIsolationLevel. If beginning the transaction or the fill throws, it cleans up, calls
' CloseConnection, fetches a connection again and repeats the build-and-fill once, so a second
' failure reaches the caller. FillDataSetWithoutTransaction follows the same build, open, fill and
' release order for a procedure without parameters, with no transaction and no retry. Both report
' failures through SetKHError and LogError before rethrowing, and both return Nothing only when no
' connection is available.
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb

Partial Public Class KHData : Implements IDisposable

#Region "                 D A T A S E T   R O U T I N E S"
    ''' <summary>Runs a stored procedure in a Evlavel database and fills a DataSet with the result.</summary>
    ''' <param name="procedureName">Name of the stored procedure.</param>
    ''' <param name="parameters">Any parameters for the stored procedure, in an array of OleDbParameters.</param>
    ''' <param name="bKeepConnectionOpen">(Optional) Whether or not to keep the database connection open after 
    ''' this routine is finished executing the command.</param>
    ''' <returns>The DataSet filled from the results, or Nothing if no connection could be made.</returns>
    Public Function FillDataSet( _
        ByVal procedureName As String, _
        ByVal parameters As OleDbParameter(), _
        Optional ByVal bKeepConnectionOpen As Boolean = True _
    ) As DataSet
        ' Every failure path resets this to Nothing before throwing, so the value returned at the
        ' end is always a completed fill.
        Dim dstData As DataSet = Nothing    'The DataSet to be returned
        Dim oAdapter As OleDbDataAdapter
        Dim oCommand As OleDbCommand
        ' EvlavelConnection returns Nothing after setting its own error code when no connection
        ' can be had; that case ends the method with Nothing rather than an exception.
        Dim oConnection As OleDbConnection = Me.EvlavelConnection()

        If (oConnection Is Nothing) Then
            'If the oConnection is nothing, then the routine EvlavelConnection has already set an error code
            Return Nothing
        End If

        'Initialize the command and command adapter
        oCommand = Nothing
        ' A failure while building the command is rethrown at once; setup errors never reach the
        ' reconnect path below, which only wraps the transaction and fill.
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = Me.mnCommandTimeout
        Catch ex As Exception
            ' If the constructor threw, oCommand is still Nothing, so this Dispose raises and the
            ' inner Catch is what logs the call and sets CommandFailure; if Dispose succeeds, the
            ' original exception is rethrown without logging.
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try
                    Me.LogError(ex2, procedureName + "(" + Me.ListParameters(parameters) + ")")
                Catch
                Finally
                End Try
                Call Me.SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
            Finally
            End Try
            Throw ex
        End Try
        ' An OleDbParameter can belong to only one parameter collection at a time, so every exit
        ' path below empties oCommand.Parameters; the same caller-owned objects are added again to
        ' the retry command and may be reused by the caller afterwards.
        If Not (parameters Is Nothing) Then
            oCommand.Parameters.AddRange(parameters)
        End If
        oAdapter = Nothing
        Try
            oAdapter = New OleDbDataAdapter()
            oAdapter.SelectCommand = oCommand
        Catch ex As Exception
            'An error occurred in initializing the adapter. Dispose of oCommand 
            'and oAdapter and throw the exception.
            Try
                Me.LogError(ex, procedureName + "(" + Me.ListParameters(parameters) + ")")
            Catch
            Finally
            End Try
            Call Me.SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                If Not (oCommand Is Nothing) Then
                    If Not (oCommand.Parameters Is Nothing) Then
                        Do While (oCommand.Parameters.Count > 0)
                            oCommand.Parameters.RemoveAt(0)
                        Loop
                    End If
                End If
            Catch
            Finally
            End Try
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
            Finally
            End Try
            oCommand = Nothing
            Try
                oAdapter.Dispose()
            Catch ex2 As Exception
            Finally
            End Try
            Throw ex
        End Try

        ' An earlier call made with bKeepConnectionOpen True can leave the connection open, so it
        ' is opened only when it is not already.
        If (oConnection.State <> ConnectionState.Open) Then
            oConnection.Open()
        End If

        Try
            'The transaction applies the isolation level chosen for this object
            Using transaction As OleDbTransaction = oConnection.BeginTransaction(Me.moIsolationLevel)
                Try
                    oAdapter.SelectCommand.Transaction = transaction
                    ' This replaces the mnCommandTimeout set when the command was built, so the
                    ' fill always waits up to 120 seconds (two minutes).
                    oAdapter.SelectCommand.CommandTimeout = 120
                    ' AddWithKey copies primary-key and constraint information into the new
                    ' tables, and Passthrough keeps the source column names for result sets that
                    ' have no table mapping.
                    oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    oAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                    dstData = New DataSet()
                    ' Each result set becomes its own table with the default names, for example a
                    ' procedure returning two result sets fills tables named Table and Table1.
                    oAdapter.Fill(dstData)
                    ' Commit is reached only after Fill returns, so a read that failed partway is
                    ' rolled back instead.
                    transaction.Commit()
                Catch ex As Exception
                    ' The error code is set before any cleanup, and each cleanup step swallows its
                    ' own exception, so the code survives even if releasing resources fails.
                    Me.SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        transaction.Rollback()
                    Catch ex2 As Exception
                    Finally
                    End Try
                    Try
                        Me.LogError(ex, procedureName + "(" + Me.ListParameters(parameters) + ")")
                    Catch ex2 As Exception
                    Finally
                    End Try
                    Try
                        ' dstData may already hold tables filled before the failure; it is
                        ' discarded so no partial result leaves the method.
                        dstData.Dispose()
                    Catch ex2 As Exception
                    Finally
                    End Try
                    dstData = Nothing
                    Try
                        If (oCommand IsNot Nothing) AndAlso (oCommand.Parameters IsNot Nothing) Then
                            Do While (oCommand.Parameters.Count > 0)
                                oCommand.Parameters.RemoveAt(0)
                            Loop
                        End If
                    Catch ex2 As Exception
                    Finally
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch ex2 As Exception
                    Finally
                    End Try
                    oCommand = Nothing
                    Try
                        oAdapter.Dispose()
                    Catch ex2 As Exception
                    Finally
                    End Try
                    Try
                        ' On failure the connection is disposed even when the caller asked to keep
                        ' it open, because the outer Catch fetches a connection again anyway.
                        oConnection.Dispose()
                    Catch ex2 As Exception
                    Finally
                    End Try
                    ' Rethrowing passes control, after the Finally below, to the outer Catch,
                    ' which runs the single retry.
                    Throw ex
                Finally
                    ' With bKeepConnectionOpen False the connection is closed and disposed after
                    ' either outcome; with True it stays open only after a successful fill, and
                    ' the command and adapter are released either way.
                    If Not (bKeepConnectionOpen) Then
                        Try
                            If (oConnection.State = ConnectionState.Open) Then
                                oConnection.Close()
                            End If
                        Catch
                        Finally
                        End Try
                    End If
                    ' On success this detaches the caller's parameters; after a failure the Catch
                    ' has already done so and oCommand is Nothing, so the guard skips it.
                    Try
                        If (oCommand IsNot Nothing) AndAlso (oCommand.Parameters IsNot Nothing) Then
                            Do While (oCommand.Parameters.Count > 0)
                                oCommand.Parameters.RemoveAt(0)
                            Loop
                        End If
                    Catch
                    Finally
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch
                    Finally
                    End Try
                    oCommand = Nothing
                    Try
                        oAdapter.Dispose()
                    Catch
                    Finally
                    End Try
                    If Not (bKeepConnectionOpen) Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        Catch ex As Exception
            Try
                ' Reached when beginning the transaction or the fill throws; the first attempt has
                ' already disposed oConnection, and CloseConnection is called, ignoring its
                ' errors, before a connection is requested again.
                Me.CloseConnection()
            Catch
            Finally
            End Try
            ' Example: a first fill that fails and a second that succeeds returns the second
            ' DataSet; if the second also fails, its exception propagates and no third attempt is
            ' made.
            oConnection = Me.EvlavelConnection
            ' Nothing means EvlavelConnection has already set an error code. The method then
            ' returns Nothing instead of throwing.
            If (oConnection Is Nothing) Then
                'No connection. Cannot continue
                Return Nothing
            Else
                'Got connection. Redo the process
                If (oCommand IsNot Nothing) AndAlso (oCommand.Parameters IsNot Nothing) Then
                    ' oCommand is normally already Nothing here because the first attempt's
                    ' Finally released it; the guard covers any path where it was not.
                    Do While (oCommand.Parameters.Count > 0)
                        oCommand.Parameters.RemoveAt(0)
                    Loop
                End If
                oCommand = Nothing
                Try
                    ' The retry rebuilds command, parameters and adapter exactly as the first
                    ' attempt did, now bound to the connection just obtained.
                    oCommand = New OleDbCommand(procedureName, oConnection)
                    oCommand.CommandType = CommandType.StoredProcedure
                    oCommand.CommandTimeout = Me.mnCommandTimeout
                Catch ex2 As Exception
                    Try
                        oCommand.Dispose()
                    Catch ex3 As Exception
                        Try
                            Me.LogError(ex3, procedureName + "(" + Me.ListParameters(parameters) + ")")
                        Catch
                        Finally
                        End Try
                        Call Me.SetKHError(KHErrorCodes.CommandFailure, ex3.ToString & vbCrLf & ex3.Message)
                    Finally
                    End Try
                    ' Setup failures during the retry propagate directly to the caller.
                    Throw ex2
                End Try
                ' This succeeds only because the first attempt removed these same parameter
                ' objects from its command.
                If Not (parameters Is Nothing) Then
                    oCommand.Parameters.AddRange(parameters)
                End If
                oAdapter = Nothing
                Try
                    oAdapter = New OleDbDataAdapter()
                    oAdapter.SelectCommand = oCommand
                Catch ex2 As Exception
                    'An error occurred in initializing the adapter. Dispose of oCommand 
                    'and oAdapter and throw the exception.
                    Try
                        Me.LogError(ex2, procedureName + "(" + Me.ListParameters(parameters) + ")")
                    Catch
                    Finally
                    End Try
                    Call Me.SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
                    Try
                        If (oCommand IsNot Nothing) AndAlso (oCommand.Parameters IsNot Nothing) Then
                            Do While (oCommand.Parameters.Count > 0)
                                oCommand.Parameters.RemoveAt(0)
                            Loop
                        End If
                    Catch
                    Finally
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch ex3 As Exception
                    Finally
                    End Try
                    oCommand = Nothing
                    Try
                        oAdapter.Dispose()
                    Catch ex3 As Exception
                    Finally
                    End Try
                    Throw ex2
                End Try

                If (oConnection.State <> ConnectionState.Open) Then
                    oConnection.Open()
                End If

                Using transaction As OleDbTransaction = oConnection.BeginTransaction(Me.moIsolationLevel)
                    Try
                        oAdapter.SelectCommand.Transaction = transaction
                        ' The retry overrides mnCommandTimeout with the same 120-second limit as
                        ' the first attempt.
                        oAdapter.SelectCommand.CommandTimeout = 120
                        oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                        oAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                        dstData = New DataSet()
                        oAdapter.Fill(dstData)
                        transaction.Commit()
                    Catch ex2 As Exception
                        ' Unlike the first attempt, a failure here is final: after rollback and
                        ' cleanup the exception leaves the method.
                        Me.SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
                        Try
                            transaction.Rollback()
                        Catch
                        Finally
                        End Try
                        Try
                            Me.LogError(ex2, procedureName + "(" + Me.ListParameters(parameters) + ")")
                        Catch
                        Finally
                        End Try
                        Try
                            dstData.Dispose()
                        Catch
                        Finally
                        End Try
                        dstData = Nothing
                        Try
                            If (oCommand IsNot Nothing) AndAlso (oCommand.Parameters IsNot Nothing) Then
                                Do While (oCommand.Parameters.Count > 0)
                                    oCommand.Parameters.RemoveAt(0)
                                Loop
                            End If
                        Catch
                        Finally
                        End Try
                        Try
                            oCommand.Dispose()
                        Catch ex3 As Exception
                        Finally
                        End Try
                        oCommand = Nothing
                        Try
                            oAdapter.Dispose()
                        Catch ex3 As Exception
                        Finally
                        End Try
                        Try
                            oConnection.Dispose()
                        Catch ex3 As Exception
                        Finally
                        End Try
                        Throw ex2
                    Finally
                        ' Same release rules as the first attempt: the connection outlives this
                        ' call only when bKeepConnectionOpen is True and the fill succeeded.
                        If Not (bKeepConnectionOpen) Then
                            Try
                                If (oConnection.State = ConnectionState.Open) Then
                                    oConnection.Close()
                                End If
                            Catch
                            Finally
                            End Try
                        End If
                        Try
                            If (oCommand IsNot Nothing) AndAlso (oCommand.Parameters IsNot Nothing) Then
                                Do While (oCommand.Parameters.Count > 0)
                                    oCommand.Parameters.RemoveAt(0)
                                Loop
                            End If
                        Catch
                        Finally
                        End Try
                        Try
                            oCommand.Dispose()
                        Catch
                        Finally
                        End Try
                        oCommand = Nothing
                        Try
                            oAdapter.Dispose()
                        Catch
                        Finally
                        End Try
                        If Not (bKeepConnectionOpen) Then
                            Try
                                oConnection.Dispose()
                            Catch
                            Finally
                            End Try
                        End If
                    End Try
                End Using
            End If
        End Try
        ' dstData holds the fill from whichever attempt succeeded; failure paths rethrow and never
        ' reach this line.
        FillDataSet = dstData
    End Function

    ''' <summary>Runs the selection stored procedure whose name is specified, and fills a dataset with the result.</summary>
    ''' <param name="procedureName">Name of the selection stored procedure.</param> 
    ''' <param name="bKeepConnectionOpen">(Optional) Whether or not to keep the database connection open after 
    ''' calling this routine.</param> 
    ''' <returns>The DataSet filled from the results, or Nothing if no connection could be made.</returns> 
    Public Function FillDataSetWithoutTransaction( _
        ByVal procedureName As String, _
        Optional ByVal bKeepConnectionOpen As Boolean = True _
    ) As DataSet

        Dim dstData As DataSet = Nothing    'The dataset to be returned
        Dim oAdapter As OleDbDataAdapter
        Dim oCommand As OleDbCommand
        ' A missing connection is handled as in FillDataSet: Nothing is returned and the error
        ' code comes from EvlavelConnection.
        Dim oConnection As OleDbConnection = Me.EvlavelConnection()

        If (oConnection Is Nothing) Then
            'If the oConnection is nothing, then the routine EvlavelConnection has already set an error code
            Return Nothing
        End If

        'Initialize the command and command adapter
        oCommand = Nothing
        Try
            ' The command carries no parameters, so the procedure runs with none supplied and
            ' there is nothing to detach during cleanup.
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = Me.mnCommandTimeout
        Catch ex As Exception
            ' As in FillDataSet, logging and the error code happen only when this Dispose itself
            ' throws.
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try
                    Me.LogError(ex2, procedureName)
                Catch
                Finally
                End Try

                Call Me.SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
            Finally
            End Try
            Throw ex
        End Try
        oAdapter = Nothing
        Try
            oAdapter = New OleDbDataAdapter()
            oAdapter.SelectCommand = oCommand
        Catch ex As Exception
            'An error occurred in initializing the adapter. Dispose of oCommand 
            'and oAdapter and throw the exception.
            Try
                ' The log context is the bare procedure name, as there is no parameter list to
                ' show.
                Me.LogError(ex, procedureName)
            Catch
            Finally
            End Try
            Call Me.SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
            Finally
            End Try
            Try
                oAdapter.Dispose()
            Catch ex2 As Exception
            Finally
            End Try
            Throw ex
        End Try

        If (oConnection.State <> ConnectionState.Open) Then
            oConnection.Open()
        End If

        Try
            ' With no transaction, moIsolationLevel plays no part here and there is nothing to
            ' commit or roll back.
            oAdapter.SelectCommand.CommandTimeout = 120
            oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oAdapter.MissingMappingAction = MissingMappingAction.Passthrough
            dstData = New DataSet()
            oAdapter.Fill(dstData)
        Catch ex As Exception
            ' A failure here is not retried: after cleanup the exception goes straight to the
            ' caller.
            Me.SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                Me.LogError(ex, procedureName)
            Catch
            Finally
            End Try
            Try
                dstData.Dispose()
            Catch
            Finally
            End Try
            dstData = Nothing
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
            Finally
            End Try
            Try
                oAdapter.Dispose()
            Catch ex2 As Exception
            Finally
            End Try
            Try
                ' A failure disposes the connection whatever bKeepConnectionOpen says, matching
                ' FillDataSet.
                oConnection.Dispose()
            Catch ex2 As Exception
            Finally
            End Try

            Throw ex
        Finally
            ' Runs after both success and failure; on failure the command and adapter were already
            ' disposed, and any error from disposing them again is swallowed.
            If Not (bKeepConnectionOpen) Then
                Try
                    If (oConnection.State = ConnectionState.Open) Then
                        oConnection.Close()
                    End If
                Catch
                Finally
                End Try
            End If
            Try
                oCommand.Dispose()
            Catch
            Finally
            End Try
            Try
                oAdapter.Dispose()
            Catch
            Finally
            End Try
            If Not (bKeepConnectionOpen) Then
                Try
                    oConnection.Dispose()
                Catch
                Finally
                End Try
            End If
        End Try

        ' dstData is set only by a fill that completed; a failed fill rethrows before this line.
        FillDataSetWithoutTransaction = dstData
    End Function

#End Region


#Region "          D E F A U L T   I M P L E M E N T A T I O N"

#End Region


End Class
