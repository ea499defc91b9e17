' Manages one shared OleDb connection for KHData and runs SQL through it, keeping the last query's
' first table as a forward-only row cursor. EvlavelConnection hands out the stored connection
' while it is open and otherwise opens a new one from msConnectionString, and every other method
' reaches the database through it. GetSQLTable fills moTable and moRow, which ReadFirst, ReadNext
' and RowItemString then walk using mnTableRowIndex, while RunSQLCommand runs statements that
' return no rows. Each stage sets a KHError code before it may fail and clears it on success, and
' a failure on a broken connection leads to one close, reconnect and retry.
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography

Partial Public Class KHData : Implements IDisposable


#Region " External Functions "

    ''' <summary>
    ''' Returns the stored connection when it is open; otherwise it discards it and opens a new one,
    ''' so callers get either an open connection or Nothing. The error code left behind on Nothing
    ''' tells which case ended it: a closed stored connection, no stored connection, or a failed
    ''' open. Exceptions from closing and from the open attempt are kept in moExceptionList rather
    ''' than thrown.
    ''' </summary>
    Public Function EvlavelConnection() As System.Data.OleDb.OleDbConnection
        If (moConn IsNot Nothing) Then
            If (moConn.State = ConnectionState.Open) Then
                ClearKHError()
                Return moConn
            Else
                ' The error is set here, but the method goes on to open a replacement, and a
                ' successful open clears it again.
                SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken")
                Try
                    moConn.Close()
                Catch ex As Exception
                    moExceptionList.Add(ex)
                End Try
                Try
                    moConn.Dispose()
                Catch ex As Exception
                    moExceptionList.Add(ex)
                End Try
                Try
                    moConn = Nothing
                Catch ex As Exception
                    moExceptionList.Add(ex)
                End Try
            End If
        Else
            ' Reached whenever no connection has been stored yet, including the first call, so
            ' this code stays if the connection string turns out to be empty.
            SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
        End If

        ' With no connection string nothing can be opened, so the error set above is what the
        ' caller sees.
        If (String.IsNullOrEmpty(msConnectionString) = True) Then Return Nothing

        Dim oConn As OleDb.OleDbConnection = Nothing
        Dim bError As Boolean = False
        Try
            ' The error is set before the attempt, so every path that returns Nothing leaves this
            ' message. The connection string is left out, as it may hold the password. It is
            ' cleared only after a connection is stored.
            SetKHError(KHErrorCodes.ConnectionFailure, "Connection failed")
            oConn = New System.Data.OleDb.OleDbConnection
            oConn.ConnectionString = msConnectionString
            oConn.Open()
        Catch ex As Exception
            moExceptionList.Add(ex)
            bError = True
        End Try
        ' On a failed open, the half-built connection is closed if it got as far as the open state
        ' and is then dropped, so Nothing is returned with the error still set.
        If (bError = True) Then
            Try
                If (oConn IsNot Nothing) Then
                    If (oConn.State = ConnectionState.Open) Then
                        oConn.Close()
                    End If
                End If
            Catch ex As Exception

            End Try
            oConn = Nothing
        End If

        If (oConn Is Nothing) Then Return Nothing
        Try
            ' Each newly opened connection runs the stored procedure ky_NETSPRemoveBlockers once
            ' before it is stored. Failures to build or run that call are swallowed and do not
            ' stop the connection from being returned.
            If (oConn.State = ConnectionState.Open) Then
                Dim oCmd As OleDb.OleDbCommand = Nothing
                Try
                    oCmd = New System.Data.OleDb.OleDbCommand("[dbo].[ky_NETSPRemoveBlockers]", oConn)
                    oCmd.CommandType = CommandType.StoredProcedure
                    oCmd.CommandTimeout = mnCommandTimeout
                Catch ex As Exception
                    Try
                        oCmd.Dispose()
                        oCmd = Nothing
                    Catch exTemp As Exception

                    End Try
                End Try
                If (oCmd IsNot Nothing) Then
                    Try
                        oCmd.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try
                    Try
                        oCmd.Dispose()
                    Catch ex As Exception

                    End Try
                    oCmd = Nothing
                End If
            End If
        Catch ex As Exception

        End Try

        ' Only here is a connection stored in moConn, so later calls reuse it until it closes or
        ' CloseConnection drops it.
        ClearKHError()
        moConn = oConn
        Return oConn
    End Function

#End Region

#Region " Run SQL "

    ''' <summary>
    ''' Runs a query and keeps its first result table as the cursor. True means moTable is set, with
    ''' moRow on the first row if there is one and mnTableRowIndex at 0. On False the previous
    ''' result is gone too, since it is cleared first, and the KHError code names the stage that
    ''' failed.
    ''' </summary>
    Public Function GetSQLTable(strSQL As String) As Boolean

        If (moRow IsNot Nothing) Then
            Try
                moRow = Nothing
            Catch ex As Exception

            End Try
        End If
        If (moTable IsNot Nothing) Then
            Try
                moTable.Dispose()
                moTable = Nothing
            Catch ex As Exception

            End Try
        End If
        mnTableRowIndex = 0

        ' Returns False with the connection error from EvlavelConnection left as it was set.
        Dim oConn As OleDbConnection = EvlavelConnection()
        If (oConn Is Nothing) Then Return False

        Dim oDataAdapter As OleDb.OleDbDataAdapter = Nothing
        Dim oDataSet As DataSet = Nothing

        ' The message changes per stage, so on a False return the code shows whether building the
        ' query or reading the data failed.
        SetKHError(KHErrorCodes.DataError, "Unable to run query")
        Try
            oDataAdapter = New System.Data.OleDb.OleDbDataAdapter(strSQL, oConn)
            oDataSet = New System.Data.DataSet
        Catch ex As Exception
            'Try Reconnection
            Try
                ' If building the adapter fails, the shared connection is closed, reopened once
                ' and the adapter built again; a second failure appends the exception text and the
                ' SQL to msError.
                CloseConnection()
            Catch exTemp As Exception

            End Try
            oConn = Nothing
            Try
                oConn = EvlavelConnection()
            Catch exTemp As Exception

            End Try
            If (oConn Is Nothing) Then
                Return False
            Else
                Try
                    oDataAdapter = New System.Data.OleDb.OleDbDataAdapter(strSQL, oConn)
                    oDataSet = New System.Data.DataSet
                Catch ex2 As Exception
                    msError = msError & vbNewLine & ex2.ToString & " - " & ex2.Message & vbNewLine & vbNewLine & strSQL
                    Try
                        oDataSet.Dispose()
                    Catch exTemp As Exception

                    End Try
                    Try
                        oDataAdapter.Dispose()
                    Catch exTemp As Exception

                    End Try
                    oDataAdapter = Nothing
                    oDataSet = Nothing
                    Return False
                End Try
            End If
        End Try

        If (oDataAdapter Is Nothing) Then
            Try
                oDataSet.Dispose()
            Catch ex2 As Exception

            End Try
            oDataSet = Nothing
            Return False
        End If

        SetKHError(KHErrorCodes.DataError, "Unable to retrieve data")

        Try
            ' AddWithKey also loads key information from the source into the table schema, and
            ' Passthrough keeps source column names as they are.
            oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough
            oDataAdapter.Fill(oDataSet)
        Catch ex As Exception

            'Try Reconnection
            Try
                ' A failed fill is treated as a possibly broken connection: close, reopen, rebuild
                ' the adapter and fill once more. CloseConnection also clears moTable and moRow,
                ' which are already empty at this point.
                CloseConnection()
            Catch exTemp As Exception

            End Try
            oConn = EvlavelConnection()
            If (oConn Is Nothing) Then
                Return False
            Else

                SetKHError(KHErrorCodes.DataError, "Unable to run query")

                Try
                    oDataAdapter = New System.Data.OleDb.OleDbDataAdapter(strSQL, oConn)
                    oDataSet = New System.Data.DataSet
                Catch ex2 As Exception
                    'Try Reconnection
                    Try
                        CloseConnection()
                    Catch exTemp As Exception

                    End Try

                    oConn = Nothing
                    Try
                        oConn = EvlavelConnection()
                    Catch exTemp As Exception

                    End Try
                    If (oConn Is Nothing) Then
                        Return False
                    Else
                        Try
                            oDataAdapter = New System.Data.OleDb.OleDbDataAdapter(strSQL, oConn)
                            oDataSet = New System.Data.DataSet
                        Catch ex3 As Exception
                            msError = msError & vbNewLine & ex3.ToString & " - " & ex3.Message & vbNewLine & vbNewLine & strSQL
                            Try
                                oDataSet.Dispose()
                            Catch ex4 As Exception

                            End Try
                            Try
                                oDataAdapter.Dispose()
                            Catch ex5 As Exception

                            End Try
                            oDataAdapter = Nothing
                            oDataSet = Nothing
                            Return False
                        End Try
                    End If
                End Try
            End If

            If (oDataAdapter Is Nothing) Then
                Try
                    oDataSet.Dispose()
                Catch ex2 As Exception

                End Try
                oDataSet = Nothing
                Return False
            End If

            Try
                oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                oDataAdapter.Fill(oDataSet)
            Catch ex2 As Exception
                ' A second fill failure is final; the SQL is added to msError so the caller can
                ' see which statement failed.
                msError = msError & vbNewLine & ex2.ToString & " - " & ex2.Message & vbNewLine & vbNewLine & strSQL
                oDataSet = Nothing
                oDataAdapter.Dispose()
                oDataAdapter = Nothing
                Return False
            End Try
        End Try
        oDataAdapter.Dispose()
        oDataAdapter = Nothing

        ' A statement that returns no result set, such as a plain update, leaves the DataSet with
        ' no table, so it fails here with its own message.
        If (oDataSet.Tables.Count = 0) Then
            SetKHError(KHErrorCodes.DataError, "No tables returned")
            oDataSet.Dispose()
            Return False
        End If
        ' Only the first table is kept; any further result sets from a multi-statement batch are
        ' dropped with the DataSet.
        moTable = oDataSet.Tables(0)
        mnTableRowIndex = 0
        If (moTable.Rows.Count > 0) Then
            Try
                moRow = moTable.Rows(0)
            Catch ex As Exception

            End Try
        End If
        oDataSet.Dispose()
        ClearKHError()
        Return True
    End Function

    ''' <summary>
    ''' Moves the cursor back to the first row. An empty table is disposed and cleared, so a later
    ''' ReadNext or RowItemString also reports no data until GetSQLTable runs again.
    ''' </summary>
    Public Function ReadFirst() As Boolean

        moRow = Nothing
        If (moTable Is Nothing) Then
            mnTableRowIndex = 0
            Return False
        End If

        Dim nRows As Integer = 0
        Try
            nRows = moTable.Rows.Count
        Catch ex As Exception

        End Try

        If (nRows = 0) Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception

            End Try
            Return False
        End If

        mnTableRowIndex = 0
        moRow = moTable.Rows.Item(mnTableRowIndex)

        Return True
    End Function

    ''' <summary>
    ''' Steps to the next row and returns True while one exists. Running past the end disposes and
    ''' clears the table, so ReadFirst cannot restart the loop afterwards. With three rows and the
    ''' index at 2, the index becomes 3, 3 &gt;= 3 holds and False is returned.
    ''' </summary>
    Public Function ReadNext()
        moRow = Nothing
        If (moTable Is Nothing) Then
            mnTableRowIndex = 0
            Return False
        End If
        Dim nRows As Integer = 0
        Try
            nRows = moTable.Rows.Count
        Catch ex As Exception

        End Try
        mnTableRowIndex = mnTableRowIndex + 1
        If (mnTableRowIndex >= nRows) Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception

            End Try
            Return False
        End If
        moRow = moTable.Rows.Item(mnTableRowIndex)
        Return True
    End Function

    ''' <summary>
    ''' Returns a column of the current row as text. DBNull becomes an empty string, DateTime
    ''' becomes a 17-digit stamp with the year first and milliseconds last, and other types use
    ''' their own ToString. A missing column or no current row falls through to reading the row at
    ''' mnTableRowIndex directly, and any failure there yields an empty string.
    ''' </summary>
    Public Function RowItemString(ByVal sItemName As String)
        If (moRow IsNot Nothing) Then
            Try
                Dim sValue As String = ""
                Select Case moRow.Item(sItemName).GetType.ToString
                    Case "System.DBNull"
                        sValue = ""
                    Case "System.DateTime"
                        Dim dt As Date = CType(moRow.Item(sItemName), Date)
                        ' Fixed width and zero-padded, so stamps sort and compare as strings; 9
                        ' seconds and 5 milliseconds end the stamp with 09005.
                        sValue = dt.ToString("yyyyMMddHHmmssfff")
                    Case Else
                        sValue = moRow.Item(sItemName).ToString
                End Select
                Return sValue
            Catch ex As Exception

            End Try
        End If

        ' The fallback reads by index without the DBNull and DateTime handling above, so dates
        ' come back in the current culture's default format.
        If (moTable Is Nothing) Then
            mnTableRowIndex = 0
            Return ""
        End If

        Dim nRows As Integer = 0
        Try
            nRows = moTable.Rows.Count
        Catch ex As Exception

        End Try

        ' An index past the last row clears the table, as ReadNext does at the end.
        If (mnTableRowIndex >= nRows) Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception

            End Try
            Return ""
        End If

        Dim sData As String = ""
        Try
            sData = moTable.Rows(mnTableRowIndex).Item(sItemName).ToString
        Catch ex As Exception

        End Try
        Return sData
    End Function


    ''' <summary>
    ''' Runs a statement that returns no rows. It returns False only when no connection can be
    ''' obtained. Failures to build or run the command are passed to LogError, appended to msError
    ''' and rethrown to the caller.
    ''' </summary>
    Public Function RunSQLCommand(strSQL As String) As Boolean

        Dim oConn As System.Data.OleDb.OleDbConnection = EvlavelConnection()
        If (oConn Is Nothing) Then Return False

        Dim oCmd As System.Data.OleDb.OleDbCommand = Nothing
        SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object")
        Try
            oCmd = New System.Data.OleDb.OleDbCommand(strSQL, oConn)
        Catch ex As Exception
            Try
                LogError(ex, strSQL)
            Catch exTemp As Exception

            End Try
            msError = msError & vbNewLine & ex.ToString & " - " & ex.Message
            oCmd = Nothing
            Throw ex
        End Try
        SetKHError(KHErrorCodes.CommandFailure, "Failed to execute command")

        Try
            ' The command uses the same timeout as the stored procedure run when a connection is
            ' opened.
            oCmd.CommandTimeout = mnCommandTimeout
            oCmd.ExecuteNonQuery()
        Catch ex As Exception

            ' A failure on a connection that is still open, such as a constraint error or a
            ' timeout, is not run again, as part of the command may already be applied. It goes
            ' to the caller as a failed retry does.
            If (oConn.State = ConnectionState.Open) Then
                Try
                    LogError(ex, strSQL)
                Catch exTemp As Exception
                End Try
                msError = msError & vbNewLine & ex.ToString & " - " & ex.Message
                oCmd.Dispose()
                Throw ex
            End If

            'Try Reconnect
            Try
                ' The connection is no longer open, so it is dropped and a new one is opened once;
                ' with none available, the method returns False without throwing.
                CloseConnection()
            Catch exTemp As Exception

            End Try
            ' One retry only, after the connection broke. The whole command text runs a second
            ' time on the new connection, so anything the first run applied before failing is
            ' applied again.
            oConn = EvlavelConnection()
            If (oConn Is Nothing) Then
                Return False
            Else

                SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object")
                Try
                    oCmd = New System.Data.OleDb.OleDbCommand(strSQL, oConn)
                Catch ex2 As Exception
                    Try
                        LogError(ex2, strSQL)
                    Catch exTemp As Exception

                    End Try
                    msError = msError & vbNewLine & ex.ToString & " - " & ex2.Message
                    oCmd = Nothing
                    Throw ex2
                End Try

                Try
                    oCmd.CommandTimeout = mnCommandTimeout
                    oCmd.ExecuteNonQuery()
                Catch ex2 As Exception
                    Try
                        LogError(ex2, strSQL)
                    Catch exTemp As Exception

                    End Try
                    msError = msError & vbNewLine & ex2.ToString & " - " & ex2.Message
                    oCmd.Dispose()
                    oCmd = Nothing
                    Throw ex2
                End Try
            End If
        End Try

        ' Reached after either the first run or the retried run succeeds. The command is disposed,
        ' but the connection stays stored for the next call.
        oCmd.Dispose()
        oCmd = Nothing

        ClearKHError()
        Return True
    End Function

    ''' <summary>
    ''' Drops the current row and table as well as the connection, and ignores close errors. The
    ''' next EvlavelConnection opens a fresh connection.
    ''' </summary>
    Public Sub CloseConnection()

        moRow = Nothing
        If (moTable IsNot Nothing) Then
            Try
                moTable.Dispose()
            Catch ex As Exception

            End Try
            Try
                moTable = Nothing
            Catch ex As Exception

            End Try
        End If

        ' Close comes before Dispose, and each is tried on its own, so a failing Close still lets
        ' Dispose run and the field is cleared either way.
        If (moConn IsNot Nothing) Then
            Try
                moConn.Close()
            Catch ex As Exception

            End Try
            Try
                moConn.Dispose()
            Catch ex As Exception

            End Try
            moConn = Nothing
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Gives callers the exceptions collected while connecting. The stored list itself is returned,
    ''' so the caller's changes to it are seen here, while a missing list yields a fresh empty one
    ''' that is not kept.
    ''' </summary>
    Public Function ExceptionList() As List(Of System.Exception)
        If (moExceptionList Is Nothing) Then Return New List(Of System.Exception)
        Return moExceptionList
    End Function

End Class
