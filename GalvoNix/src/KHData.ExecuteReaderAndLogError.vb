' Runs stored procedures over OLE DB inside a transaction, retries once on a new connection, and
' records failures. ExecuteNonQuery and ExecuteReader each build a command on the connection from
' EvlavelConnection and commit on success. On a failure from the transaction step onward they call
' CloseConnection, get a connection again and try exactly once more. Failures go to SetKHError and
' LogError. LogError first inserts a row through ExecuteNonQuery with spInsertErrorLog and falls
' back to a text file under the application data or temp folder. The remaining methods read and
' write keys in two INI files, whose paths are held in msEvlavelConsole and msEvlavelSAMIni,
' through GetPrivateProfileString and WritePrivateProfileString.
Imports System.IO
Imports System.Data.OleDb

Partial Public Class KHData
    Implements IDisposable

#Region "ExecuteNonQuery"

    ''' <summary>
    ''' Returns the count that ExecuteNonQuery reports for the procedure, or -1 when
    ''' EvlavelConnection yields no connection on either attempt. With bKeepConnectionOpen True the
    ''' connection stays open after success for later calls, while False closes and disposes it in
    ''' the Finally blocks. Exceptions from the second attempt reach the caller.
    ''' </summary>
    Public Overloads Function ExecuteNonQuery(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer

        ' Nothing from EvlavelConnection stops the call before any command is built.
        Dim cn As OleDbConnection = EvlavelConnection()
        If cn Is Nothing Then Return -1

        ' All later steps use oConnection; the retry path points it at the new connection.
        Dim oConnection As OleDbConnection = cn 'DEV-2782 - Launched the connection on a separate variable
        'Create the command
        Dim cmd As OleDbCommand = Nothing
        ' If building the command fails, the exception is rethrown with no retry. The log entry
        ' and SetKHError below run only inside the handler for a failing Dispose.
        Try
            cmd = New OleDbCommand(procedureName, oConnection)
            cmd.CommandType = CommandType.StoredProcedure
            ' The timeout in seconds comes from the mnCommandTimeout field, and both attempts use
            ' it.
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                cmd.Dispose()
            Catch ex2 As Exception
                Try
                    ' Skipping the log for spInsertErrorLog prevents recursion. LogError calls
                    ' ExecuteNonQuery with that procedure, so a failing log insert would otherwise
                    ' try to log itself again.
                    If procedureName <> "spInsertErrorLog" Then
                        LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                    End If
                Catch
                    'Nothing we can do here
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() + vbCrLf & ex2.Message)
            End Try
            Throw ex
        End Try

        'Open the connection
        If oConnection.State <> ConnectionState.Open Then oConnection.Open()


        ' Only failures from here on reach the retry in the outer Catch. An Open failure just
        ' above goes straight to the caller.
        Try
            ' moIsolationLevel is a class field, so the first attempt and the retry run at the
            ' same isolation level.
            Dim transaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
            Using (transaction)
                Try
                    If Not parameters Is Nothing Then
                        ' An OleDbParameter can belong to only one parameter collection at a time.
                        ' That is why every exit path below empties cmd.Parameters, so the same
                        ' caller array can be added again on the retry or on a later call.
                        cmd.Parameters.AddRange(parameters)
                    End If
                    cmd.Transaction = transaction
                    Dim result As Integer
                    ' Commit only follows a successful execute. Any exception skips it and goes to
                    ' the rollback below.
                    result = cmd.ExecuteNonQuery()
                    transaction.Commit()
                    Return result
                Catch ex As Exception
                    ' The failure is recorded before cleanup, so it stays recorded even if the
                    ' retry later succeeds.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString() + vbCrLf & ex.Message)
                    Try
                        ' Rollback can fail on a broken connection. That failure is swallowed so
                        ' the remaining cleanup and the rethrow still run.
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        If procedureName <> "spInsertErrorLog" Then
                            LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                        End If
                    Catch
                        'Nothing we can do here
                    End Try
                    Try
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                        'Nothing we can do here
                    End Try
                    Try
                        cmd.Dispose()
                    Catch ex2 As Exception
                    End Try
                    ' With cmd cleared here, the Finally block's parameter and Dispose steps have
                    ' nothing left to release on this path.
                    cmd = Nothing
                    Try
                        ' On failure the connection is disposed whatever bKeepConnectionOpen says.
                        ' The retry then asks EvlavelConnection for a new one.
                        oConnection.Dispose()
                    Catch ex2 As Exception
                    End Try

                    ' The rethrow passes through Finally and out of the Using, then lands in the
                    ' outer Catch, which starts the retry.
                    Throw ex
                Finally
                    ' Finally runs on success as well as failure. On success it is the only place
                    ' the command is released and, when bKeepConnectionOpen is False, the
                    ' connection closed.
                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then oConnection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                        'Nothing we can do here
                    End Try
                    Try
                        cmd.Dispose()
                    Catch
                    End Try
                    cmd = Nothing
                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using

        Catch ex As Exception
            ' The retry path is entered at most once. The first exception is not rethrown from
            ' here, so if the retry succeeds the caller gets only the result, while the earlier
            ' SetKHError call and log entry remain.
            Try
                CloseConnection()
            Catch
                'Nothing we can do here
            End Try
            ' If no connection is available for the retry, the method returns -1 and the first
            ' exception is dropped.
            cn = EvlavelConnection()
            If cn Is Nothing Then Return -1

            oConnection = cn
            'Create the command
            If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                While cmd.Parameters.Count > 0
                    cmd.Parameters.RemoveAt(0)
                End While
            End If
            cmd = Nothing

            Try
                cmd = New OleDbCommand(procedureName, oConnection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout
            Catch exInner As Exception
                Try
                    cmd.Dispose()
                Catch exInner2 As Exception
                    Try
                        If procedureName <> "spInsertErrorLog" Then
                            LogError(exInner2, procedureName + "(" + ListParameters(parameters) + ")")
                        End If
                    Catch
                        'Nothing we can do here
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exInner2.ToString() + vbCrLf & exInner2.Message)
                End Try
                Throw exInner
            End Try

            'Open the connection
            If oConnection.State <> ConnectionState.Open Then oConnection.Open()

            'Create a transaction
            Dim transaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
            ' This attempt mirrors the first with the same rollback, logging and cleanup. It has
            ' no outer handler, so its exception propagates to the caller.
            Using (transaction)
                Try
                    If Not parameters Is Nothing Then
                        cmd.Parameters.AddRange(parameters)
                    End If
                    cmd.Transaction = transaction
                    Dim result As Integer
                    result = cmd.ExecuteNonQuery()
                    transaction.Commit()
                    Return result
                Catch exInner As Exception
                    SetKHError(KHErrorCodes.CommandFailure, exInner.ToString() + vbCrLf & exInner.Message)
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Try
                        If procedureName <> "spInsertErrorLog" Then
                            LogError(exInner, procedureName + "(" + ListParameters(parameters) + ")")
                        End If
                    Catch
                        'Nothing we can do here
                    End Try
                    Try
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                        'Nothing we can do here
                    End Try
                    Try
                        cmd.Dispose()
                    Catch exInner1 As Exception
                    End Try
                    cmd = Nothing
                    Try
                        oConnection.Dispose()
                    Catch exInner2 As Exception
                    End Try
                    Throw exInner
                Finally
                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then oConnection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                        'Nothing we can do here
                    End Try
                    Try
                        cmd.Dispose()
                    Catch
                    End Try
                    cmd = Nothing
                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Try
    End Function
#End Region


    Public Function ExecuteReader(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As String

        Dim sIsLogoChanged As String = String.Empty

        Dim cn As OleDbConnection = EvlavelConnection()
        If cn Is Nothing Then Return Nothing

        Dim oConnection As OleDbConnection = cn
        'Create the command
        Dim cmd As OleDbCommand = Nothing
        ' Command construction is handled as in ExecuteNonQuery, except that LogError is called
        ' for every procedure name here.
        Try
            cmd = New OleDbCommand(procedureName, oConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                cmd.Dispose()
            Catch ex2 As Exception
                Try
                    LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                    'Nothing we can do here
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() + vbCrLf & ex2.Message)
            End Try
            Throw ex
        End Try

        'Open the connection
        If oConnection.State <> ConnectionState.Open Then oConnection.Open()
        ' Unlike ExecuteNonQuery there is no inner Catch, so a failure in this attempt is neither
        ' logged nor passed to SetKHError. Leaving the Using without Commit disposes the
        ' transaction uncommitted before the outer Catch retries.
        Try

            Using transaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    If oConnection.State <> ConnectionState.Open Then oConnection.Open()
                    If Not parameters Is Nothing Then cmd.Parameters.AddRange(parameters)
                    cmd.Transaction = transaction
                    ' Output parameters get their values only once the reader is closed.
                    cmd.ExecuteReader().Close()
                    '2768 get the value for IsMessageChanged and IsLogoChanged only
                    sIsLogoChanged = cmd.Parameters("@IsLogoChanged").Value.ToString
                    ' Commit comes after the output is read, so a missing @IsLogoChanged also
                    ' abandons the transaction.
                    transaction.Commit()
                    Return sIsLogoChanged
                Finally
                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then oConnection.Close()
                        Catch
                        End Try
                    End If

                    Try
                        ' Detaches the caller's parameters, so the retry or a later call can add
                        ' the same array again.
                        cmd.Parameters.Clear()
                        cmd.Dispose()
                    Catch
                    End Try

                    ' With bKeepConnectionOpen True the connection is left open here even after a
                    ' failure.
                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        Catch ex As Exception
            ' A single retry, as in ExecuteNonQuery. It returns Nothing if no connection is
            ' available now, and exceptions from this attempt reach the caller.
            Try
                CloseConnection()
            Catch
                'Nothing we can do here
            End Try
            cn = EvlavelConnection()
            If cn Is Nothing Then Return Nothing

            oConnection = cn
            'Create the command
            cmd = Nothing
            Try
                cmd = New OleDbCommand(procedureName, oConnection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout
            Catch exInner As Exception
                Try
                    cmd.Dispose()
                Catch exInner2 As Exception
                    Try
                        ' Only the procedure name is logged on this path, without its parameter
                        ' list.
                        LogError(exInner2, procedureName)
                    Catch
                        'Nothing we can do here
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exInner2.ToString() + vbCrLf & exInner2.Message)
                End Try
                Throw exInner
            End Try

            'Open the connection
            If oConnection.State <> ConnectionState.Open Then
                oConnection.Open()
            End If
            'Create a transaction
            Using transaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    If oConnection.State <> ConnectionState.Open Then oConnection.Open()
                    If Not parameters Is Nothing Then cmd.Parameters.AddRange(parameters)
                    cmd.Transaction = transaction
                    ' The failed attempt's Finally cleared the parameters from its command, so
                    ' AddRange above accepts the same array on this new command.
                    cmd.ExecuteReader().Close()

                    '2768 get the value for IsMessageChanged and IsLogoChanged only
                    sIsLogoChanged = cmd.Parameters("@IsLogoChanged").Value.ToString

                    transaction.Commit()
                    Return sIsLogoChanged
                Finally
                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then oConnection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        cmd.Parameters.Clear()
                        cmd.Dispose()
                    Catch
                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Try
    End Function

    ''' <summary>
    ''' Collects assembly details for the log entry and hands them to the six-argument overload. The
    ''' stack walk takes the first frame whose method is declared outside the executing assembly, so
    ''' this method and other frames of this assembly are skipped. A caller in another assembly
    ''' supplies the name and version reported as the caller. If there is no such frame, the caller
    ''' fields stay empty and are left out of the entry.
    ''' </summary>
    Private Function LogError(ByVal objEx As Exception, ByVal sMethod As String) As String
        Dim stTrace() As StackFrame = Nothing
        Dim sCallingAssembly As String = String.Empty
        Dim sCallingVersion As String = String.Empty

        ' Each reflection step is guarded on its own, so logging still goes ahead with fewer
        ' details when any of them fails.
        Try
            stTrace = New StackTrace().GetFrames
        Catch
        End Try
        If Not stTrace Is Nothing Then
            Dim objAssemblyExecuting As System.Reflection.Assembly = Nothing
            Try
                objAssemblyExecuting = System.Reflection.Assembly.GetExecutingAssembly
            Catch
            End Try
            If Not objAssemblyExecuting Is Nothing Then
                For Each stFrame As StackFrame In stTrace
                    Dim mb As System.Reflection.MethodBase = Nothing
                    Try
                        mb = stFrame.GetMethod
                    Catch
                    End Try
                    If Not mb Is Nothing Then
                        Try
                            If Not mb.DeclaringType Is Nothing AndAlso mb.DeclaringType.Assembly IsNot objAssemblyExecuting Then
                                Dim objCallerAssembly As System.Reflection.Assembly = mb.DeclaringType.Assembly
                                sCallingAssembly = objCallerAssembly.GetName.Name
                                sCallingVersion = objCallerAssembly.GetName.Version().ToString
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        End If
        Dim sAssembly As String = String.Empty
        Dim sVersion As String = String.Empty

        'Is there a calling assembly
        Try
            ' GetCallingAssembly names the assembly of the method that called this one. On failure
            ' the executing assembly is used instead, and the version lookup below follows the
            ' same fallback.
            sAssembly = System.Reflection.Assembly.GetCallingAssembly().GetName().Name
        Catch
            Try
                sAssembly = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
            Catch
            End Try
        End Try
        'Get calling assembly version
        Try
            sVersion = System.Reflection.Assembly.GetCallingAssembly().GetName().Version.ToString()
        Catch
            Try
                sVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            Catch
            End Try
        End Try
        Return LogError(objEx, sMethod, sAssembly, sVersion, sCallingAssembly, sCallingVersion)
    End Function
    ''' <summary>
    ''' Manage error logging
    ''' </summary>
    ''' <param name="objEx">Exception being reported</param>
    ''' <param name="sMethod">Method from which the exception was thrown</param>
    ''' <param name="sAssembly">Assembly that threw the exception</param>
    ''' <param name="sVersion">Assembly version</param>
    ''' <returns>Text path to error log if we have trouble logging in the database</returns>
    Public Function LogError(ByVal objEx As Exception, ByVal sMethod As String, ByVal sAssembly As String, ByVal sVersion As String) As String
        ' Passes the caller fields as empty strings, so the entry lists only the given assembly
        ' and version.
        Return LogError(objEx, sMethod, sAssembly, sVersion, String.Empty, String.Empty)
    End Function
    ''' <summary>
    ''' Returns OK after a database insert, the text file path after a file fallback, or FAIL when
    ''' neither works. The insert goes through ExecuteNonQuery with spInsertErrorLog, which that
    ''' method never logs again, so a failed insert drops into the file branch here instead of
    ''' recursing.
    ''' </summary>
    Private Function LogError(ByVal objEx As Exception, ByVal sMethod As String, ByVal sAssembly As String, ByVal sVersion As String, ByVal sCallingAssembly As String, ByVal sCallingVersion As String) As String

        ' Five slots, indexes 0 to 4, one for each value sent to spInsertErrorLog in the order
        ' filled below.
        Dim parameters(4) As OleDbParameter

        'Log the error in the message table (Yes you can have your cake and eat it too!!!)
        Try
            ' An empty or Nothing CurrentHandlerCode is sent as an empty string.
            If Not String.IsNullOrEmpty(CurrentHandlerCode) Then
                parameters(0) = New OleDbParameter("@CurrentLogOn", CurrentHandlerCode)
            Else
                parameters(0) = New OleDbParameter("@CurrentLogOn", "")
            End If
            Try
                parameters(1) = New OleDbParameter("@ExceptionMessage", objEx.ToString())
            Catch
            End Try
            parameters(2) = New OleDbParameter("@Source", objEx.Source)
            'TargetSite in most errors is giving a 'Sub Main' result, 
            'so use what was provided for the method name because that is more helpful.
            If String.IsNullOrEmpty(sMethod) Then
                ' A non-empty sMethod is used as given. TargetSite is consulted only when sMethod
                ' is empty, and an empty name is sent when both are absent.
                If Not objEx.TargetSite Is Nothing Then
                    parameters(3) = New OleDbParameter("@MethodName", objEx.TargetSite.ToString())
                Else
                    parameters(3) = New OleDbParameter("@MethodName", String.Empty)
                End If
            Else
                parameters(3) = New OleDbParameter("@MethodName", sMethod)
            End If

            Dim sStackTrace As String = String.Empty
            If Not String.IsNullOrEmpty(sCallingAssembly) Then
                If Not String.IsNullOrEmpty(sStackTrace) Then sStackTrace += vbCrLf
                sStackTrace += "Called From: " + sCallingAssembly
            End If
            If Not String.IsNullOrEmpty(sCallingVersion) Then
                If Not String.IsNullOrEmpty(sStackTrace) Then sStackTrace += vbCrLf
                sStackTrace += "Caller Version: " + sCallingVersion
            End If
            If Not String.IsNullOrEmpty(sAssembly) Then
                If Not String.IsNullOrEmpty(sStackTrace) Then sStackTrace += vbCrLf
                sStackTrace += "Assembly: " + sAssembly
            End If
            If Not String.IsNullOrEmpty(sVersion) Then
                If Not String.IsNullOrEmpty(sStackTrace) Then sStackTrace += vbCrLf
                sStackTrace += "Assembly Version: " + sVersion
            End If
            If Not String.IsNullOrEmpty(objEx.StackTrace) Then
                If Not String.IsNullOrEmpty(sStackTrace) Then sStackTrace += vbCrLf
                sStackTrace += objEx.StackTrace
            End If
            parameters(4) = New OleDbParameter("@StackTrace", sStackTrace)
            ' Uses the default bKeepConnectionOpen True, so the connection stays open after
            ' logging.
            ExecuteNonQuery("spInsertErrorLog", parameters)
            Return "OK"
        Catch ex As Exception

            ' The file fallback is reached when building the parameters or the insert throws.
            Dim sLogFullPath As String
            Dim LogPath As String

            Try
                ' The first choice is Evlavel\Errors under the user's application data folder.
                ' Each level is created if absent, and the path ends with a backslash for the file
                ' name appended later.
                LogPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                If Right(LogPath, 1) <> "\" Then
                    LogPath = LogPath & "\"
                End If
                LogPath = LogPath & "Evlavel"
                If Not (Directory.Exists(LogPath)) Then
                    Directory.CreateDirectory(LogPath)
                End If
                LogPath = LogPath & "\Errors"
                If Not (Directory.Exists(LogPath)) Then
                    Directory.CreateDirectory(LogPath)
                End If
                LogPath = LogPath & "\"

            Catch ex1 As Exception
                LogPath = ""
            End Try

            ' The temp folder is tried only when the application data path failed. If that also
            ' fails, the error is shown in a message box and nothing is written.
            If LogPath = "" Then
                Try
                    'Fall back to the temp folder
                    LogPath = Path.GetTempPath()
                    If Right(LogPath, 1) <> "\" Then
                        LogPath = LogPath & "\"
                    End If
                    LogPath = LogPath & "Evlavel"
                    If Not (Directory.Exists(LogPath)) Then
                        Directory.CreateDirectory(LogPath)
                    End If
                    LogPath = LogPath & "\Errors"
                    If Not (Directory.Exists(LogPath)) Then
                        Directory.CreateDirectory(LogPath)
                    End If
                    LogPath = LogPath & "\"
                Catch ex2 As Exception
                    'KHLog will not log here
                    LogPath = ""
                    MsgBox("Unable to log error" & vbCrLf & vbCrLf & objEx.ToString())
                    Return "FAIL"
                End Try
            End If

            ' There is one file per handler code. For example, code 17 gives LOGHandler17.txt, and
            ' an empty code gives LOGHandler.txt.
            sLogFullPath = LogPath + "LOGHandler" + CurrentHandlerCode + ".txt"

            Try
                If Not (File.Exists(sLogFullPath)) Then
                    File.Create(sLogFullPath).Close()
                End If

                ' The file is opened in append mode, so each failure adds a new block with the
                ' time, the user id from intUserId, the message, source, target site and stack
                ' trace.
                Using Sw As StreamWriter = New StreamWriter(sLogFullPath, True)
                    Sw.WriteLine("")
                    Sw.WriteLine("")
                    Sw.WriteLine("This is the current Error Logged Time : ")
                    Sw.WriteLine("---------------------------------------------")
                    Sw.WriteLine(Date.Now)
                    Sw.WriteLine()
                    Sw.WriteLine()
                    Sw.WriteLine("This is the current Logged UserID : ")
                    Sw.WriteLine("-------------------------------------------")
                    Sw.WriteLine(intUserId.ToString())
                    Sw.WriteLine()
                    Sw.WriteLine()
                    Sw.WriteLine("This is the current Error Message : ")
                    Sw.WriteLine("--------------------------------------------")
                    Sw.Write(objEx.Message.ToString())
                    Sw.WriteLine()
                    Sw.WriteLine()
                    Sw.WriteLine("This is the current Source Error Log : ")
                    Sw.WriteLine("-------------------------------------------")
                    ' Any exception while writing, such as Source, TargetSite or StackTrace being
                    ' Nothing, ends the block there and returns FAIL. Lines already written stay
                    ' in the file because the Using still closes the writer.
                    Sw.WriteLine(objEx.Source.ToString())
                    Sw.WriteLine()
                    Sw.WriteLine()
                    Sw.WriteLine("This is the current TargetSite Error Log : ")
                    Sw.WriteLine("-----------------------------------------------")
                    Sw.WriteLine(objEx.TargetSite.ToString())
                    Sw.WriteLine()
                    Sw.WriteLine()
                    Sw.WriteLine("This is the current StackTrace Error Log : ")
                    Sw.WriteLine("-----------------------------------------------")
                    Sw.Write(objEx.StackTrace.ToString())
                End Using

            Catch ex3 As Exception
                'KHLog will not log here
                Return "FAIL"
            End Try

            Return sLogFullPath

        End Try

    End Function

#Region "Console Methods"

    ''' <summary>
    ''' Reads one key from the INI file whose path is in msEvlavelConsole. An unset path returns an
    ''' empty string without touching the file system.
    ''' </summary>
    Public Function GetConsoleValue(ByVal sSection As String, ByVal sValue As String) As String

        If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
        '7433 : If value is Blank then return "" without doing any check to resolve worst performance issue.
        If msEvlavelConsole = "" Then Return ""

        Dim nLength As Integer
        Dim sBuffer As String
        Dim nSize As Integer
        Dim sDefault As String
        ' GetPrivateProfileString fills at most 256 characters including its terminating null, so
        ' longer values come back cut to 255.
        sBuffer = Space(256)
        nSize = 256
        sDefault = ""

        ' The return value is the number of characters copied. A missing key copies the empty
        ' default and returns 0.
        nLength = GetPrivateProfileString(sSection, sValue, sDefault, sBuffer, nSize, msEvlavelConsole)

        ' Trims the space padding left from Space(256). For example, a stored value ABC gives
        ' nLength 3 and the result ABC.
        sBuffer = Left(sBuffer, nLength)
        If String.IsNullOrEmpty(sBuffer) Then sBuffer = ""
        Return sBuffer

    End Function

    ''' <summary>
    ''' Writes one key into the same INI file and returns the API's success flag, or False when no
    ''' path is configured.
    ''' </summary>
    Public Function SetConsoleValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean

        If String.IsNullOrEmpty(msEvlavelConsole) Then Return False
        '7433 : If value is Blank then return False without doing any check to resolve worst performance issue.
        If msEvlavelConsole = "" Then Return False
        ' Creates an empty file first when none exists yet, so the write always finds a file at
        ' that path.
        If Not File.Exists(msEvlavelConsole) Then File.WriteAllText(msEvlavelConsole, "")
        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelConsole)

    End Function

#End Region

#Region "SAM Methods"

    ''' <summary>
    ''' Performs the same read as GetConsoleValue against the file named by msEvlavelSAMIni, with
    ''' the same 256-character buffer and truncation.
    ''' </summary>
    Public Function GetSAMValue(ByVal sSection As String, ByVal sValue As String) As String

        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""
        '7433 : If value is Blank then return "" without doing any check to resolve worst performance issue.
        If msEvlavelSAMIni = "" Then Return ""

        Dim nLength As Integer
        Dim sBuffer As String
        Dim nSize As Integer
        Dim sDefault As String
        sBuffer = Space(256)
        nSize = 256
        sDefault = ""

        nLength = GetPrivateProfileString(sSection, sValue, sDefault, sBuffer, nSize, msEvlavelSAMIni)

        sBuffer = Left(sBuffer, nLength)
        If String.IsNullOrEmpty(sBuffer) Then sBuffer = ""
        Return sBuffer

    End Function

    ''' <summary>
    ''' Write counterpart for msEvlavelSAMIni. It creates an empty file first if needed and returns
    ''' False when no path is set.
    ''' </summary>
    Public Function SetSAMValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean

        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return False
        '7433 : If value is Blank then return False without doing any check to resolve worst performance issue.
        If msEvlavelSAMIni = "" Then Return False
        If Not File.Exists(msEvlavelSAMIni) Then File.WriteAllText(msEvlavelSAMIni, "")
        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelSAMIni)

    End Function

#End Region

End Class
