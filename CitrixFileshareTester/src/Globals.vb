' Shared helpers for a tester that connects to a database through one KHData object, checks that
' the folders the database lists can be reached, and reports to its own Windows event log.
' ReConnect keeps a connection that is already open. Otherwise it disposes the old object, builds
' a new one and sets its current handler, then logs diagnostics and checks each listed folder,
' recording the flagged one in SCWPFolder. Both event-log writers first make sure the
' KHFSSyncTester source is bound to KHFSSyncTesterLog, re-registering it if not. Shared fields
' hold the connection, the cached temp folder path and the drive-to-UNC map, so their values last
' for the whole process.
Imports GalvoNix

Public Class Globals

    ''' <summary>
    ''' Shared by IsConnected, ReConnect and Disconnect, and Nothing until ReConnect first builds
    ''' it. Disconnect closes and disposes the object but keeps the reference, so only ReConnect
    ''' replaces it.
    ''' </summary>
    Friend Shared oKHD As GalvoNix.KHData = Nothing

    ''' <summary>
    ''' ReConnect sets this to the trimmed Folder value of an existing row flagged ISSCWPFolder.
    ''' With several such rows the last one wins, and a run that finds none leaves the earlier value
    ''' in place.
    ''' </summary>
    Friend Shared SCWPFolder As String = String.Empty

    ''' <summary>
    ''' Drive-root cache used by GetUNCPath. It is keyed by the lower-cased first three characters
    ''' of a path, such as "h:\", and holds a UNC prefix ending in a backslash. For "h:\docs\a.txt"
    ''' (13 characters) resolved to "\\srv\share\docs\a.txt" (22 characters), the prefix kept is its
    ''' first 22 - 13 + 3 = 12 characters, "\\srv\share\".
    ''' </summary>
    Private Shared moUNCDrives As New Dictionary(Of String, String)


    ''' <summary>
    ''' Opens HKCU\software\Evlavel\KHSyncService for read/write, creating Evlavel and
    ''' KHSyncService when they are missing. Returns Nothing when any level cannot be opened or
    ''' created, and logs each failure. The returned key is open and is the caller's to close.
    ''' </summary>
    Public Shared Function GetKHSyncServiceRegistryKey() As Microsoft.Win32.RegistryKey
        Dim oKHSyncServicekey As Microsoft.Win32.RegistryKey
        Dim oSoftwareUserkey As Microsoft.Win32.RegistryKey = Nothing
        Dim oEvlavelUserkey As Microsoft.Win32.RegistryKey
        Try
            ' ReadWriteSubTree is used at each level so the subkeys opened or created beneath can
            ' be written. An exception and a Nothing result are handled the same way.
            oSoftwareUserkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            oSoftwareUserkey = Nothing
        End Try
        If oSoftwareUserkey Is Nothing Then
            WriteEventLogEntry("Reading Current User's software Registry Key returned Nothing", EventLogEntryType.Error)
            GetKHSyncServiceRegistryKey = Nothing
            Exit Function
        End If
        oEvlavelUserkey = Nothing
        Try
            oEvlavelUserkey = oSoftwareUserkey.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software\Evlavel Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            oEvlavelUserkey = Nothing
        End Try
        ' OpenSubKey returns Nothing for a missing key, so a missing level is created here rather
        ' than treated as an error.
        If oEvlavelUserkey Is Nothing Then
            Try
                oEvlavelUserkey = oSoftwareUserkey.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                WriteEventLogEntry("Error creating Current User's software\Evlavel Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
                oEvlavelUserkey = Nothing
            End Try
        End If
        If oEvlavelUserkey Is Nothing Then
            WriteEventLogEntry("Reading Current User's software\Evlavel Registry Key returned Nothing", EventLogEntryType.Error)
            ' The software key is the only handle open at this point, so it is closed before the
            ' early return.
            oSoftwareUserkey.Close()
            Return Nothing
        End If
        oKHSyncServicekey = Nothing
        Try
            oKHSyncServicekey = oEvlavelUserkey.OpenSubKey("KHSyncService", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software\Evlavel\KHSyncServices Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            oKHSyncServicekey = Nothing
        End Try
        ' Uses the same open-then-create fallback as the level above. If both fail, the method
        ' still closes the parents and returns Nothing.
        If oKHSyncServicekey Is Nothing Then
            Try
                oKHSyncServicekey = oEvlavelUserkey.CreateSubKey("KHSyncService", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                WriteEventLogEntry("Error creating Current User's software\Evlavel\KHSyncServices Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
                oKHSyncServicekey = Nothing
            End Try
        End If
        ' Only the two parent keys are closed. The returned key keeps its own handle and stays
        ' usable.
        oEvlavelUserkey.Close()
        oSoftwareUserkey.Close()
        Return oKHSyncServicekey
    End Function

    ''' <summary>
    ''' Writes one entry to KHFSSyncTesterLog under the source KHFSSyncTester at the given level.
    ''' The source checks and the source creation sit outside any Try, so an exception from
    ''' SourceExists, DeleteEventSource or CreateEventSource reaches the caller. A failure to open
    ''' the log or to write the entry is ignored.
    ''' </summary>
    Public Shared Sub WriteEventLogEntry(ByVal sEntry As String, ByVal nType As EventLogEntryType)
        ' making sure that we have a valid event log to hook into

        If EventLog.SourceExists("KHFSSyncTester") = True Then
            ' Does our source match the Log it is attached to...
            Dim sEventLogName As String = ""
            Try
                ' If the lookup throws, sEventLogName stays "", which fails the comparison below,
                ' so the source is deleted and recreated.
                sEventLogName = EventLog.LogNameFromSourceName("KHFSSyncTester", System.Environment.MachineName)
            Catch
            End Try
            ' A source bound to any other log is deleted so the creation step below can bind it to
            ' KHFSSyncTesterLog, because a source name can belong to only one log.
            If Not sEventLogName = "KHFSSyncTesterLog" Then
                ' Nope, so lets delete the orphaned source
                EventLog.DeleteEventSource("KHFSSyncTester")
            End If
        End If
        ' Now, does the Source not exist...
        Dim oSource As New EventSourceCreationData("KHFSSyncTester", "KHFSSyncTesterLog")
        ' Let's check it has been reinstated correctly !!
        If EventLog.SourceExists("KHFSSyncTester") = False Then EventLog.CreateEventSource(oSource)

        ' Let's establish the log
        ' but what if we can't - we want to continue - just that if something's gone wrong
        ' that we know about it
        Dim oEventLog As EventLog = Nothing
        Try
            ' Opens the log by name on the local machine with this source, so the entry is written
            ' under KHFSSyncTester.
            oEventLog = New EventLog("KHFSSyncTesterLog", System.Environment.MachineName, "KHFSSyncTester")
            oEventLog.WriteEntry(sEntry, nType)
        Catch ex As Exception

        End Try
        ' The log object is disposed whether or not the write succeeded. If constructing it
        ' failed, it is still Nothing and this step is skipped.
        If (Not (oEventLog Is Nothing)) Then
            Try
                oEventLog.Dispose()
            Catch
            End Try
        End If
        oEventLog = Nothing
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Repairs the source and writes the entry the same way as WriteEventLogEntry, but always at
    ''' Error level. When ex is given, its message is appended on a new line, so "Copy failed" with
    ''' "Access denied" writes two lines. A Nothing ex writes sEntry alone.
    ''' </summary>
    Public Shared Sub WriteEventLogError(ByVal sEntry As String, ByVal ex As Exception)
        ' making sure that we have a valid event log to hook into

        If EventLog.SourceExists("KHFSSyncTester") = True Then
            ' Does our source match the Log it is attached to...
            Dim sEventLogName As String = ""
            Try
                sEventLogName = EventLog.LogNameFromSourceName("KHFSSyncTester", System.Environment.MachineName)
            Catch
            End Try
            If Not sEventLogName = "KHFSSyncTesterLog" Then
                ' Nope, so lets delete the orphaned source
                EventLog.DeleteEventSource("KHFSSyncTester")
            End If
        End If
        ' Now, does the Source not exist...
        Dim oSource As New EventSourceCreationData("KHFSSyncTester", "KHFSSyncTesterLog")
        ' Let's check it has been reinstated correctly !!
        If EventLog.SourceExists("KHFSSyncTester") = False Then EventLog.CreateEventSource(oSource)

        ' Let's establish the log
        ' but what if we can't - we want to continue - just that if something's gone wrong
        ' that we know about it
        Dim oEventLog As EventLog = Nothing
        Try
            oEventLog = New EventLog("KHFSSyncTesterLog", System.Environment.MachineName, "KHFSSyncTester")
            If (Not (ex Is Nothing)) Then
                sEntry = sEntry & vbCrLf & ex.Message
            End If
            oEventLog.WriteEntry(sEntry, EventLogEntryType.Error)
        Catch

        End Try
        If (Not (oEventLog Is Nothing)) Then
            Try
                oEventLog.Dispose()
            Catch
            End Try
        End If
        oEventLog = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns True at once when the shared connection is open. Otherwise it disposes the old
    ''' object, creates a fresh KHData and checks it. False comes from a constructor exception, a
    ''' Nothing object, a positive KHErrorCode or a failed folder check, and each of these cases
    ''' logs an Error entry first.
    ''' </summary>
    Public Shared Function ReConnect() As Boolean
        If Not IsConnected() Then
            Disconnect()
        Else
            Return True
        End If
        Try
            oKHD = New GalvoNix.KHData()
            ' SetCurrentHandler ignores an empty handler name, so in that case this call leaves
            ' CurrentHandlerCode untouched.
            SetCurrentHandler(oKHD, ComponentLogon.LogonHandler.sHandler)
        Catch ex As Exception
            WriteEventLogEntry("Failed to establish Connection to Evlavel database: " & vbCrLf & vbCrLf & ex.ToString() & vbCrLf & ex.Message, EventLogEntryType.Error)
            Return False
        End Try
        If oKHD Is Nothing Then
            WriteEventLogEntry("System did not create a Evlavel Data Connection. No errors were raised.", EventLogEntryType.Error)
            Return False
        End If
        ' With a positive KHErrorCode the method stops. It builds one message from the code, the
        ' trimmed error text, the console path and whether that file exists, and the exe path and
        ' whether sam.ini was found, then logs the message and returns False.
        If oKHD.KHErrorCode() > 0 Then
            Dim sMsg As String = oKHD.KHErrorCode().ToString()
            If (Not (oKHD.KHError() Is Nothing)) AndAlso (Not String.IsNullOrEmpty(oKHD.KHError())) Then
                sMsg = sMsg & " - " & oKHD.KHError().Trim()
            End If

            sMsg = sMsg & vbCrLf & "Console: "
            Try
                ' Each lookup section has its own Try, so a throwing property adds "UNABLE TO
                ' ESTABLISH" to its own line while the remaining lines are still written.
                If (oKHD.EvlavelConsole() Is Nothing) Then
                    sMsg = sMsg & " NOT PRESENT"
                ElseIf String.IsNullOrEmpty(oKHD.EvlavelConsole()) Then
                    sMsg = sMsg & " BLANK"
                Else
                    sMsg += " " & oKHD.EvlavelConsole()
                    sMsg = sMsg & vbCrLf & "Console Exists: "
                    Try
                        If (System.IO.File.Exists(oKHD.EvlavelConsole()) = True) Then
                            sMsg = sMsg & "True"
                        Else
                            sMsg = sMsg & "False"
                        End If

                    Catch ex As Exception
                        sMsg = sMsg & "Error trying to establish Console existence - " & ex.Message

                    End Try
                End If
            Catch
                sMsg = sMsg & " UNABLE TO ESTABLISH"
            End Try
            sMsg = sMsg & vbCrLf & "EXE Path: "
            Try
                If (oKHD.EvlavelExePath() Is Nothing) Then
                    sMsg = sMsg & " NOT PRESENT"
                ElseIf String.IsNullOrEmpty(oKHD.EvlavelExePath()) Then
                    sMsg = sMsg & " BLANK"
                Else
                    sMsg += " " & oKHD.EvlavelExePath()
                    sMsg = sMsg & vbCrLf & "SAM Exists: "
                    Dim sSAMPath As String = System.IO.Path.Combine(oKHD.EvlavelExePath(), "sam.ini")
                    Try
                        If (System.IO.File.Exists(sSAMPath)) Then
                            sMsg = sMsg & "True"
                            sMsg = sMsg & vbCrLf & "SAM: " & sSAMPath
                        Else
                            ' sam.ini is looked for under EvlavelExePath first, then beside this
                            ' assembly. CodeBase is a file URI, so LocalPath turns it into a file
                            ' system path.
                            Dim oCodeBase As System.Uri = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                            sSAMPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oCodeBase.LocalPath), "sam.ini")
                            If (Not (System.IO.File.Exists(sSAMPath))) Then sSAMPath = String.Empty
                            If String.IsNullOrEmpty(sSAMPath) Then
                                sMsg = sMsg & "False"
                            Else
                                sMsg = sMsg & "True"
                                sMsg = sMsg & vbCrLf & "SAM: " & sSAMPath
                            End If
                        End If
                    Catch ex As Exception
                        sMsg = sMsg & "Error trying to establish SAM existence - " & ex.Message

                    End Try
                End If
            Catch
                sMsg = sMsg & " UNABLE TO ESTABLISH"
            End Try
            sMsg = sMsg & vbCrLf & vbCrLf & "Please check the ""Log On As"" values for this Service and ensure that you are using Credentials that have full access to the Evlavel Application and the Database from this machine's location"
            WriteEventLogEntry(sMsg, EventLogEntryType.Error)
            Return False
        End If
        ' bOK starts True and only the folder checks below clear it, so from here the method
        ' returns False only for folder problems.
        Dim bOK As Boolean = True
        With oKHD
            Dim sMsg As String
            ' The connection is opened here if it is not open already. The outcome goes only into
            ' the diagnostic message, so a connection that stays closed skips the folder check
            ' below and leaves bOK True.
            If (oKHD.EvlavelConnection() Is Nothing) Then
                sMsg = "Connection to the Database failed. No connection object" & vbCrLf & vbCrLf
            Else
                Try
                    If (oKHD.EvlavelConnection().State <> ConnectionState.Open) Then
                        oKHD.EvlavelConnection().Open()
                    End If
                    If (oKHD.EvlavelConnection().State <> ConnectionState.Open) Then
                        sMsg = "Connection to the Database failed. Database left in State: " & oKHD.EvlavelConnection().State.ToString() & vbCrLf & vbCrLf
                    Else
                        sMsg = "Connection to the Database succeeded" & vbCrLf & vbCrLf
                    End If
                Catch ex As Exception
                    sMsg = "Failed to check Database Connection State: " & ex.Message & vbCrLf & vbCrLf
                End Try
            End If
            ' The message lists the console, the sam.ini location, the server and the database.
            ' sam.ini is looked for under the exe path first, then beside this assembly, and is
            ' shown as "" when neither exists.
            sMsg = sMsg & "Console: " & oKHD.EvlavelConsole() & vbCrLf
            Dim sSAM As String = System.IO.Path.Combine(oKHD.EvlavelExePath(), "sam.ini")
            If (Not (System.IO.File.Exists(sSAM))) Then
                Dim oCodeBase As System.Uri = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                sSAM = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oCodeBase.LocalPath), "sam.ini")
                If (Not (System.IO.File.Exists(sSAM))) Then sSAM = String.Empty
            End If
            sMsg = sMsg & "SAM: " & sSAM & vbCrLf
            sMsg = sMsg & "Server: " & oKHD.EvlavelServer() & vbCrLf
            sMsg = sMsg & "Database: " & oKHD.EvlavelDatabase() & vbCrLf
            ' The summary reaches the event log only in debug mode, as an Information entry.
            If (Application.mbDebugMode = True) Then
                WriteEventLogEntry(sMsg, EventLogEntryType.Information)
            End If


            ' Any exception that escapes the nested checks is swallowed here, leaving bOK as it
            ' was set so far.
            Try
                If (Not (oKHD.EvlavelConnection() Is Nothing)) Then
                    If (oKHD.EvlavelConnection().State = ConnectionState.Open) Then
                        Dim sSQL As String = Nothing
                        Dim oDS As System.Data.DataSet = Nothing
                        sSQL = ResCode.GetSQLStatement("Folders")
                        oDS = Nothing
                        Try
                            oDS = DBCode.FillDataSetFromSQLStatement(sSQL)
                        Catch ex As Exception
                            ' A failing Folders query is logged only at Information level and
                            ' leaves bOK True, so ReConnect can still succeed.
                            WriteEventLogEntry("Unable to execute SQL Statement" & vbCrLf & sSQL & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Information)
                        End Try
                        If (Not (oDS Is Nothing)) Then
                            If (Not (oDS.Tables Is Nothing)) Then
                                If (oDS.Tables.Count > 0) Then
                                    If (Not (oDS.Tables(0).Columns Is Nothing)) Then
                                        ' A result without a Folder column, or with no rows, is
                                        ' skipped without changing bOK.
                                        If (oDS.Tables(0).Columns.Contains("Folder") = True) Then
                                            If (Not (oDS.Tables(0).Rows Is Nothing)) Then
                                                If (oDS.Tables(0).Rows.Count > 0) Then
                                                    Dim bFolderExists As Boolean = False
                                                    For Each oRow As DataRow In oDS.Tables(0).Rows
                                                        bFolderExists = False
                                                        Try
                                                            ' Each row's Folder value is trimmed before the
                                                            ' existence test. A missing folder logs an Error and
                                                            ' clears bOK, but the loop goes on, so every folder
                                                            ' that cannot be reached gets its own entry.
                                                            bFolderExists = System.IO.Directory.Exists(oRow("Folder").ToString().Trim())
                                                            If (bFolderExists = False) Then
                                                                bOK = False
                                                                WriteEventLogEntry("Error trying to access folder: " & oRow("Folder").ToString().Trim() & " - Folder does not exist", EventLogEntryType.Error)
                                                            Else
                                                                ' CBool throws on a DBNull value or a missing
                                                                ' ISSCWPFolder column. The Catch below then logs it
                                                                ' as a folder failure even though the folder exists.
                                                                ' For example, the row " \\srv\scwp " with
                                                                ' ISSCWPFolder 1 sets SCWPFolder to "\\srv\scwp".
                                                                If CBool(oRow("ISSCWPFolder")) Then SCWPFolder = oRow("Folder").ToString().Trim()
                                                            End If
                                                        Catch ex As Exception
                                                            ' The second write runs only if the first one
                                                            ' throws, for instance from the event source calls
                                                            ' it makes outside its own Try.
                                                            Try
                                                                WriteEventLogEntry("Error trying to access folder: " & oRow("Folder").ToString().Trim() & " - " & ex.Message, EventLogEntryType.Error)
                                                            Catch ex2 As Exception
                                                                WriteEventLogEntry("Error trying to access folders. Please check UNCAlias table and SCWPFolder in SystemConfig", EventLogEntryType.Error)
                                                            End Try
                                                            bOK = False
                                                        End Try
                                                    Next
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            Try
                                oDS.Dispose()
                            Catch
                            End Try
                        End If
                    End If
                End If
            Catch
            End Try
        End With

        ' Any failed folder adds one closing summary entry after the per-folder entries, and
        ' ReConnect then returns False.
        If (bOK = False) Then
            WriteEventLogEntry("The Service is unable to access the Network locations that it needs to access in order to perform the functionality required. Please review previous messages in this Event Log for further details" & vbCrLf & vbCrLf & "Please ensure that the necessary Network locations can be reached from this Machine, and that the ""Log On As"" values for this Service are using Credentials that are able to access these locations when running as a Service", EventLogEntryType.Error)
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Closes and then disposes the shared object, ignoring a failure of either step. oKHD still
    ''' refers to the disposed object afterwards.
    ''' </summary>
    Public Shared Sub Disconnect()
        If Not (oKHD Is Nothing) Then
            Try
                oKHD.CloseConnection()
            Catch
            End Try
            Try
                oKHD.Dispose()
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' No return type is declared, so the Boolean comes back boxed as Object. The result is True
    ''' only when the object exists, has a connection, and that connection's State is Open. Closed
    ''' or any other state counts as disconnected.
    ''' </summary>
    Public Shared Function IsConnected()
        If oKHD Is Nothing Then Return False
        If oKHD.EvlavelConnection() Is Nothing Then Return False
        If oKHD.EvlavelConnection().State <> ConnectionState.Open Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Runs the DATFolders statement and returns each row's Folder value in row order, untrimmed. A
    ''' failing query (logged at Information level), a result without a Folder column, or no rows
    ''' all give an empty list. A DBNull Folder value makes CStr throw out of the method.
    ''' </summary>
    Public Shared Function DATFolders() As List(Of String)
        Dim oFolders As New List(Of String)
        Dim oDS As System.Data.DataSet
        Dim sSQL As String = ResCode.GetSQLStatement("DATFolders")
        oDS = Nothing
        Try
            oDS = DBCode.FillDataSetFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogEntry("Unable to execute SQL Statement" & vbCrLf & sSQL & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Information)
        End Try
        If (Not (oDS Is Nothing)) Then
            If (Not (oDS.Tables Is Nothing)) Then
                If (oDS.Tables.Count > 0) Then
                    If (Not (oDS.Tables(0).Columns Is Nothing)) Then
                        If (oDS.Tables(0).Columns.Contains("Folder") = True) Then
                            If (Not (oDS.Tables(0).Rows Is Nothing)) Then
                                If (oDS.Tables(0).Rows.Count > 0) Then
                                    For Each oRow As DataRow In oDS.Tables(0).Rows
                                        oFolders.Add(CStr(oRow("Folder")))
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Try
                oDS.Dispose()
            Catch
            End Try
        End If
        Return oFolders
    End Function

    ''' <summary>
    ''' Returns quietly when the file is missing or its existence cannot be checked. Attributes are
    ''' reset to Normal first so a read-only file can still be deleted, and a failure at that step
    ''' is ignored. An exception from Delete itself reaches the caller; ClearFolder catches it for
    ''' each file.
    ''' </summary>
    Public Shared Sub DeleteFileHard(ByVal sFile As String)
        Dim bFileExists As Boolean = False
        Try
            bFileExists = System.IO.File.Exists(sFile)
        Catch
        End Try
        If (bFileExists = False) Then Exit Sub
        Try
            System.IO.File.SetAttributes(sFile, System.IO.FileAttributes.Normal)
        Catch
        End Try
        System.IO.File.Delete(sFile)
    End Sub

    ' GetMyRunName Function
    '------------------------------------------------------------------------------------
    '    Funtion will extract the name of the program that is running, removing any trailing
    '    extension and a leading path, if applicable
    '
    Public Shared Function GetMyRunName() As String
        'returns the name of the running assembly without the extension
        Dim oProc As System.Diagnostics.Process
        Dim sProgram As String
        Dim nPos As Integer

        ' ProcessName carries no extension, so cutting at the first period only matters for names
        ' that contain dots: "My.Tester" becomes "My".
        oProc = System.Diagnostics.Process.GetCurrentProcess()
        sProgram = oProc.ProcessName
        nPos = sProgram.IndexOf(".")
        If (nPos > -1) Then
            sProgram = sProgram.Substring(0, nPos)
        End If

        GetMyRunName = sProgram

    End Function

    ''' <summary>
    ''' Set only after all three folder levels exist. Every failed attempt returns "" without
    ''' storing anything, so the next read retries from scratch.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String

    ''' <summary>
    ''' Builds LocalApplicationData\Evlavel\&lt;run name&gt;\Temp, falling back to the temp path as
    ''' the base. Returns "" when no base is found, the base does not exist, or any level cannot be
    ''' created.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get
            Dim bOK As Boolean
            Dim sReturn As String = ""
            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then Return msEvlavelTempFolderPath
            Try
                ' The local application data folder is preferred. The temp path is tried only when
                ' that folder comes back empty or the call throws.
                sReturn = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception

            End Try
            If (sReturn = "") Then
                Try
                    sReturn = System.IO.Path.GetTempPath()
                Catch ex As Exception

                End Try
            End If
            bOK = False
            If (sReturn = "") Then Return ""
            Try
                If (Right(sReturn, 1) = "\") Then
                    sReturn = sReturn.Substring(0, sReturn.Length - 1)
                End If
            Catch ex As Exception

            End Try
            Try
                bOK = System.IO.Directory.Exists(sReturn)
            Catch ex As Exception

            End Try
            ' The base folder itself is never created; only the three levels below it are.
            If bOK = False Then Return ""
            ' Right, now to create the Evlavel Folder
            sReturn = System.IO.Path.Combine(sReturn, "Evlavel")
            Try
                If System.IO.Directory.Exists(sReturn) = False Then
                    System.IO.Directory.CreateDirectory(sReturn)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' Now to create the Service Folder 
            sReturn = System.IO.Path.Combine(sReturn, GetMyRunName())
            Try
                If System.IO.Directory.Exists(sReturn) = False Then
                    System.IO.Directory.CreateDirectory(sReturn)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' Right, now to create the Temp Folder
            sReturn = System.IO.Path.Combine(sReturn, "Temp")
            Try
                If System.IO.Directory.Exists(sReturn) = False Then
                    System.IO.Directory.CreateDirectory(sReturn)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelTempFolderPath = sReturn
            Return sReturn
        End Get
    End Property


    ''' <summary>
    ''' Keeps characters in a-z, A-Z and 0-9, plus "#", "$", "@", space and period, and turns every
    ''' other character into "_", one for one, so the result has the input's length. Separators
    ''' become "_" too, so the result is a single name rather than a path: "C:\a b\c?.txt" becomes
    ''' "C__a b_c_.txt". An empty input returns "".
    ''' </summary>
    Public Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        'To avoid people returning paths in error...we basically strip out bad characters
        Dim nLen As Integer = sOrg.Length

        Dim c As String
        Dim i As Integer
        Dim s As String = ""

        ' The loop counts from one, so Substring(i - 1, 1) reads the character at index i - 1.
        For i = 1 To nLen
            c = sOrg.Substring(i - 1, 1)
            ' just as we do not want to retun quotes, so we do not want to worry about making them safe,
            ' neither do we want multiple spaces
            Select Case True
                Case (c >= "a") And (c <= "z")
                    s = s & c
                Case (c >= "A") And (c <= "Z")
                    s = s & c
                Case (c >= "0") And (c <= "9")
                    s = s & c
                Case c = "#"
                    s = s & c
                Case c = "$"
                    s = s & c
                Case c = "@"
                    s = s & c
                Case c = " "
                    s = s & c
                Case c = "."
                    s = s & c
                Case Else
                    s = s & "_"
            End Select
        Next
        Return s
    End Function

End Class
