' Checks whether files exist under impersonation, saves a document's previous content as a new
' version, and copies a file through memory so that the source and the target can be reached under
' different identities. FileSaveNewVersion asks the database to reserve a version row and its file
' path, copies the current file there, and puts the modified file in the original's place. It then
' either stamps the versioning date or, when a copy step failed, deletes the reserved row.
' FileCopy reads the whole source under the source identity, ends that identity, takes on the
' target identity and writes the buffer in chunks of 1,000,000 bytes. Both copy phases stop when
' the timeout passes, when the shared FastCopyThread is not the calling thread, or when the
' stopwatch reported through GetStopwatchMilliseconds reaches 5000 ms.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports System.Security.Cryptography

Partial Public Class NetworkSecurity


    ''' <summary>
    ''' Returns True only when the FileInfo for sPath reports the file as present. A False with an
    ''' empty ErrorString means the path was empty, was "about:blank", or the file is absent. A
    ''' False with ErrorString filled means that building, refreshing or querying the FileInfo
    ''' threw, and the error has been logged.
    ''' </summary>
    Public Shared Function FileExists(ByVal sPath As String, ByRef ErrorString As String) As Boolean
        ErrorString = String.Empty
        If String.IsNullOrEmpty(sPath) Then Return False
        If sPath = "about:blank" Then Return False

        ' Impersonation for sPath starts before any file access, so the check sees the file under
        ' that identity. Every return path below disposes oImp, and a failing Dispose is
        ' swallowed.
        Dim oImp As New ImpersonationClass(sPath)
        oImp.StartImpersonation()


        If String.IsNullOrEmpty(sPath) Then
            Try
                LogError(New Exception("No path specified"))
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            Return False
        End If

        Dim oFile As System.IO.FileInfo
        Try
            oFile = New IO.FileInfo(sPath)
        Catch ex As Exception
            ' Logging is tried first with the path for context, then plainly. If both fail, the
            ' failure is swallowed, so only ErrorString and the False result report the problem.
            Try
                LogError(ex, "FileExists With Attempts, New FileInfo: " & sPath)
            Catch
                Try
                    LogError(ex)
                Catch
                End Try
            End Try

            ErrorString = "Error trying to get File Info: " & ex.Message
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            Return False
        End Try

        Try
            ' Refresh reloads the file's state, so Exists reflects the disk at this moment and not
            ' any state cached earlier.
            oFile.Refresh()
        Catch ex As Exception
            Try
                LogError(ex, "FileExists with retry: " & sPath)
            Catch
                Try
                    LogError(ex)
                Catch
                End Try
            End Try

            ErrorString = "Error refreshing File Info: " & ex.Message
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            Return False
        End Try

        Dim bExists As Boolean = False
        Try
            bExists = oFile.Exists()
        Catch ex2 As Exception
            Try
                LogError(ex2, "FileExists with Retry - " & sPath)
            Catch
                Try
                    LogError(ex2)
                Catch
                End Try
            End Try
            ErrorString = "Error trying to establish file existence: " & ex2.Message
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            Return False
        End Try
        ' The success path ends the impersonation the same way as the error paths before it
        ' returns the result.
        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try
            oImp = Nothing
        End If

        'dispose of file objects
        oFile = Nothing

        Return bExists

    End Function



    ''' <summary>
    ''' Saves the file at sOriginalLocation as a new numbered version, then replaces it with the
    ''' file at sModifiedLocation. The call returns quietly when either path is empty or missing,
    ''' when KHData cannot be created, or when the version query fails or returns no rows. An error
    ''' raised during the file copies is rethrown after the reserved version row has been removed.
    ''' </summary>
    Public Shared Sub FileSaveNewVersion(ByVal nTrackReference As Integer, _
                                                       ByVal sOriginalLocation As String, _
                                                       ByVal sModifiedLocation As String, _
                                                       ByVal sCurrentHandler As String, _
                                                       ByVal sNewVersionComment As String)

        If String.IsNullOrEmpty(sOriginalLocation) Then Exit Sub
        If String.IsNullOrEmpty(sModifiedLocation) Then Exit Sub
        ' Both files must exist before a version row is reserved, so a missing file costs no
        ' database call.
        If Not FileExists(sOriginalLocation) Then Exit Sub
        If Not FileExists(sModifiedLocation) Then Exit Sub

        ' A KHData that cannot be constructed ends the call silently, before any file is touched.
        Dim oData As GalvoNix.KHData = Nothing
        Try
            oData = New GalvoNix.KHData
        Catch
        End Try
        If oData Is Nothing Then Exit Sub

        Dim dsResults As DataSet = Nothing
        Dim bSavedAsNewVersion As Boolean = False
        Dim nDocVersion As Integer = 0
        Dim oSaveError As Exception = Nothing

        Try
            'Create parameters and add them to the parameters array
            Dim TrackReference As New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            TrackReference.Value = nTrackReference

            Dim NewVersionComment As New System.Data.OleDb.OleDbParameter("Comment", OleDb.OleDbType.VarChar, -1)
            NewVersionComment.Value = sNewVersionComment


            Dim Parameters(1) As System.Data.OleDb.OleDbParameter
            Parameters(0) = TrackReference
            Parameters(1) = NewVersionComment

            ' The code reads the id and FilePath columns of the first returned row as the reserved
            ' version number and the path for the old content. A failing call is swallowed, which
            ' leaves dsResults Nothing and ends the call with no file change.
            dsResults = oData.FillDataSet("[dbo].[ky_NETSPGetNextDocumentVersion]", Parameters, True)
        Catch
        End Try

        ' When the query returned no table or no rows, nothing is copied, no row is deleted and no
        ' error is raised.
        If dsResults IsNot Nothing Then
            If dsResults.Tables IsNot Nothing AndAlso dsResults.Tables.Count > 0 AndAlso _
                                                    dsResults.Tables(0).Rows IsNot Nothing AndAlso _
                                                    dsResults.Tables(0).Rows.Count > 0 Then

                Dim sNewFileLocation As String = String.Empty
                Try
                    ' A conversion failure leaves whichever value was not yet read at its default,
                    ' nDocVersion 0 or sNewFileLocation empty. With nDocVersion 0 the rollback
                    ' below skips the delete call.
                    nDocVersion = CInt(dsResults.Tables(0).Rows(0).Item("id"))
                    sNewFileLocation = CStr(dsResults.Tables(0).Rows(0).Item("FilePath"))
                Catch
                End Try

                Try
                    ' A stale file at the reserved path is removed first, so the copy of the
                    ' current original lands on a fresh target.
                    If FileExists(sNewFileLocation) Then
                        DeleteFileHard(sNewFileLocation)
                    End If

                    ' The original content goes to the version path before the original is
                    ' touched, so it is kept before being overwritten.
                    FileCopy(sOriginalLocation, sNewFileLocation, True)

                    If Not String.IsNullOrEmpty(sModifiedLocation) Then

                        ' The original is deleted only while both files are still present, so it
                        ' is not removed if the modified file disappeared after the checks above.
                        If FileExists(sModifiedLocation) AndAlso FileExists(sOriginalLocation) Then
                            DeleteFileHard(sOriginalLocation)
                        End If

                        FileCopy(sModifiedLocation, sOriginalLocation, True)
                        ' The creation and last write times of the replaced original are both set
                        ' to the modified file's last write time, so the new original carries that
                        ' timestamp instead of the copy time.
                        FileSetCreationTime(sOriginalLocation, FileGetLastWriteTime(sModifiedLocation))
                        FileSetLastWriteTime(sOriginalLocation, FileGetLastWriteTime(sModifiedLocation))
                        ' This flag becomes True only after every copy and time step has
                        ' succeeded.
                        bSavedAsNewVersion = True
                    End If
                Catch ex As Exception
                    oSaveError = ex
                End Try
            End If

            ' Any failure in the copy sequence leaves bSavedAsNewVersion False. The reserved
            ' version row is then deleted, and the failure is raised below.
            If Not bSavedAsNewVersion Then
                ' Rollback runs only when a positive version id was read. Errors of the delete
                ' call are swallowed, so the copy error, if any, is what surfaces.
                If nDocVersion > 0 Then
                    Dim pDocVer As System.Data.OleDb.OleDbParameter
                    Dim Parameters2(0) As System.Data.OleDb.OleDbParameter
                    pDocVer = New System.Data.OleDb.OleDbParameter("id", OleDb.OleDbType.Integer)
                    pDocVer.Value = nDocVersion
                    Parameters2(0) = pDocVer
                    Try

                        oData.ExecuteNonQuery("[dbo].[ky_NETSPDeleteDocumentVersion]", Parameters2, True)

                    Catch
                    End Try
                End If
            Else
                ' On success the versioning date of the tracked document is recorded for the
                ' current handler. The handler parameter holds 10 characters.
                Dim TrackReference As New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                TrackReference.Value = nTrackReference

                Dim Handler As New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
                Handler.Value = sCurrentHandler


                Dim newDateTime As New System.Data.OleDb.OleDbParameter("DateTime", OleDb.OleDbType.VarChar, 20)

                ' The date is sent as text. The format "yyyy-MM-dd HH:mm:ss" gives 19 characters
                ' in 24-hour time, which fits the 20-character parameter.
                newDateTime.Value = FileGetLastWriteTime(sModifiedLocation).ToString("yyyy-MM-dd HH:mm:ss")

                ''Create parameters and add them to the parameters array
                Dim Parameters(2) As System.Data.OleDb.OleDbParameter
                Parameters(0) = TrackReference
                Parameters(1) = Handler
                Parameters(2) = newDateTime

                ' Unlike the query and the delete, this call is not wrapped, so its error reaches
                ' the caller and the dataset disposal below does not run.
                oData.ExecuteNonQuery("[dbo].[ky_NETSPSetDocVersioningDate]", Parameters, True)

            End If

            Try
                dsResults.Dispose()
            Catch
            End Try
            dsResults = Nothing
            ' The copy error is raised only after the dataset is released and, when needed, the
            ' reserved row is deleted.
            If oSaveError IsNot Nothing Then Throw oSaveError
        End If


    End Sub

#Region "File functions"
    ''' <summary>
    ''' Copies sSource to sTarget by reading the whole file into a byte array and writing it back
    ''' out, so the source can be read under one identity and the target written under another. Each
    ''' CDUser flag selects the ClientDocumentsSecurity credentials for that side instead of the
    ''' impersonation set up for the path. oTimeOut is measured from the start of the call across
    ''' both phases. bLogError controls logging only; errors are raised either way.
    ''' </summary>
    Friend Shared Sub FileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByVal oTimeOut As TimeSpan, ByVal bLogError As Boolean)
        ' StartStopwatch begins the measure that is read back through GetStopwatchMilliseconds.
        ' With no handler attached, RaiseEvent does nothing and nMS stays 0, so the 5000 ms limit
        ' never applies.
        RaiseEvent StartStopwatch()
        ' nStart is taken once, so time spent reading the source counts against oTimeOut during
        ' the write.
        Dim nStart As Long = DateTime.Now.Ticks

        Dim oE As System.Exception = Nothing
        Dim bytes() As Byte = New Byte() {}
        Dim cdSource As New ImpersonationClass(sSource)
        Dim cdTarget As New ImpersonationClass(sTarget)
        If bSourceAsCDUser = True Then
            ' When the path itself calls for impersonation, a copy as the client-documents user is
            ' not attempted, and the Sub returns without copying or raising. The target side below
            ' follows the same rule.
            If cdSource.MustImpersonate Then Exit Sub
            cdSource = New ImpersonationClass(String.Empty)
            cdSource.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            ' Without the flag, the source is read under the impersonation set up for the source
            ' path.
            cdSource.StartImpersonation()
        End If



        ' The empty-source check runs after impersonation has started, so it releases both
        ' impersonation objects before raising "No Source specified".
        If String.IsNullOrEmpty(sSource) Then
            Try
                Dim oE2 As New System.Exception("No Source specified")
                oE = oE2
                If bLogError Then LogError(oE2)
            Catch

            End Try
            If cdSource IsNot Nothing Then
                Try
                    cdSource.Dispose()
                Catch
                End Try
                cdSource = Nothing
            End If
            If cdTarget IsNot Nothing Then
                Try
                    cdTarget.Dispose()
                Catch
                End Try
                cdTarget = Nothing
            End If


            If oE IsNot Nothing Then Throw oE
            Exit Sub
        End If

        'Bring the file in memory
        Try
            Dim oStream As IO.FileStream = Nothing
            Dim oBReader As IO.BinaryReader = Nothing

            Dim oFileInfo As System.IO.FileInfo = Nothing
            Dim Length As Integer = 0

            Try
                oFileInfo = New System.IO.FileInfo(sSource)
            Catch
            End Try
            ' Length is an Integer, so CInt raises OverflowException for a source above
            ' 2,147,483,647 bytes, and that error reaches the outer Catch. If the FileInfo could
            ' not be built, Length stays 0 and the source is treated as empty.
            If oFileInfo IsNot Nothing Then Length = CInt(oFileInfo.Length)
            ' A zero-length source is never opened, but the target is still created, empty, below.
            If Length = 0 Then
                bytes = New Byte() {}
            Else
                Try
                    ' FileShare.ReadWrite lets the source be read while other processes hold it
                    ' open for writing. An open failure is kept in oE and raised below, because
                    ' Length stays above 0.
                    oStream = New System.IO.FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Catch ex As Exception
                    oE = ex
                End Try
                If oStream IsNot Nothing Then
                    Try
                        oBReader = New System.IO.BinaryReader(oStream)
                    Catch
                    End Try
                    If oBReader IsNot Nothing Then
                        bytes = New Byte() {}
                        ' The buffer is sized to the whole file up front. With Length 2,500,000
                        ' the loop reads 1,000,000 bytes at offset 0, then 1,000,000 at offset
                        ' 1,000,000, then the last 500,000 at offset 2,000,000.
                        ReDim bytes(Length - 1)
                        Dim nCounter As Integer = 0
                        Try
                            ' Each pass checks four stop conditions before reading: the overall
                            ' oTimeOut, FastCopyThread cleared, FastCopyThread pointing at another
                            ' thread, and the stopwatch reaching 5000 ms. Any stop empties bytes
                            ' and is raised once the source is closed.
                            While Length > 0
                                Dim nNow As Long = DateTime.Now.Ticks
                                Dim oElapsed As TimeSpan = TimeSpan.FromTicks(nNow - nStart)
                                If oElapsed.TotalMilliseconds > oTimeOut.TotalMilliseconds Then
                                    bytes = New Byte() {}
                                    Exit Try
                                End If

                                If FastCopyThread Is Nothing Then
                                    bytes = New Byte() {}
                                    Exit Try
                                End If

                                ' The caller must set FastCopyThread to its own thread before
                                ' calling. Otherwise the copy of any non-empty source stops at the
                                ' first chunk.
                                If FastCopyThread IsNot Threading.Thread.CurrentThread() Then
                                    bytes = New Byte() {}
                                    Exit Try
                                End If

                                Dim nMS As Integer = 0
                                RaiseEvent GetStopwatchMilliseconds(nMS)
                                If nMS >= 5000 Then
                                    bytes = New Byte() {}
                                    Exit Try
                                End If

                                If Length > 1000000 Then
                                    oBReader.ReadBytes(1000000).CopyTo(bytes, nCounter)
                                    nCounter = nCounter + 1000000
                                    Length = Length - 1000000
                                Else
                                    oBReader.ReadBytes(Length).CopyTo(bytes, nCounter)
                                    Length = 0
                                End If
                            End While
                        Catch ex As Exception
                            ' A read error also empties bytes, and is raised once the source
                            ' is closed.
                            oE = ex
                            bytes = New Byte() {}
                        End Try

                    End If

                End If

            End If


            ' Reader and stream are closed after every outcome of the read, before the result is
            ' checked, so the source is no longer held open when an error is raised.
            If oBReader IsNot Nothing Then
                Try
                    oBReader.Close()
                Catch
                End Try
                Try
                    oBReader.Dispose()
                Catch
                End Try
                oBReader = Nothing
            End If

            If oStream IsNot Nothing Then
                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
                oStream = Nothing

            End If

            oFileInfo = Nothing
            ' Length is left above 0 when the source was not read in full.
            If Length > 0 Then Throw If(oE, New OperationCanceledException("The copy of " & sSource & " was stopped before the source was read."))
        Catch ex As Exception
            ' Errors of the read phase, including the cancellation raised just above, are logged
            ' when asked, both impersonations are released and the error is rethrown, so the
            ' target is never opened.
            Try
                oE = ex
                If bLogError Then LogError(ex, "trying to read source file")
            Catch

            End Try
            If cdSource IsNot Nothing Then
                Try
                    cdSource.Dispose()
                Catch
                End Try
                cdSource = Nothing
            End If
            If cdTarget IsNot Nothing Then
                Try
                    cdTarget.Dispose()
                Catch
                End Try
                cdTarget = Nothing
            End If

            If oE IsNot Nothing Then Throw oE

        End Try


        'Reset impersonation to use target folder
        If cdSource IsNot Nothing Then
            ' The source impersonation ends before the target one starts, so each side is accessed
            ' only under its own identity. The bytes read carry the data across the switch.
            Try
                cdSource.Dispose()
            Catch
            End Try
            cdSource = Nothing

        End If

        If bTargetAsCDUser Then
            ' As on the source side, a target path that needs its own impersonation makes the
            ' client-documents copy return quietly, and the bytes read are discarded.
            If cdTarget.MustImpersonate Then Exit Sub
            cdTarget = New ImpersonationClass(String.Empty)
            cdTarget.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            cdTarget.StartImpersonation()
        End If


        ' An empty target is reported only after the whole source has been read.
        If String.IsNullOrEmpty(sTarget) Then
            Try
                Dim oE2 As New System.Exception("No Target specified")
                oE = oE2
                If bLogError Then LogError(oE2)
            Catch

            End Try
            If cdSource IsNot Nothing Then
                Try
                    cdSource.Dispose()
                Catch
                End Try
                cdSource = Nothing

            End If
            If cdTarget IsNot Nothing Then
                Try
                    cdTarget.Dispose()
                Catch
                End Try
                cdTarget = Nothing
            End If

            If oE IsNot Nothing Then Throw oE
            Exit Sub
        End If


        Dim bExists As Boolean = False
        ' The target's existence is checked here only when overwriting. Without overwrite, the
        ' check happens at the start of the write block below.
        If bOverwrite Then
            Try
                bExists = System.IO.File.Exists(sTarget)
            Catch ex3 As Exception
                Try
                    oE = ex3
                    If bLogError Then LogError(ex3)
                Catch

                End Try
                If cdSource IsNot Nothing Then
                    Try
                        cdSource.Dispose()
                    Catch
                    End Try
                    cdSource = Nothing

                End If
                If cdTarget IsNot Nothing Then
                    Try
                        cdTarget.Dispose()
                    Catch
                    End Try
                    cdTarget = Nothing
                End If

                If oE IsNot Nothing Then Throw oE
                Exit Sub

            End Try
        End If


        If bExists Then
            If bOverwrite Then
                Try
                    ' An existing target is removed with DeleteFileHard before writing. A failure
                    ' there is logged, releases the impersonations and is raised.
                    DeleteFileHard(sTarget)
                Catch ex As Exception
                    Try
                        oE = ex
                        If bLogError Then LogError(ex)
                    Catch

                    End Try
                    If cdSource IsNot Nothing Then
                        Try
                            cdSource.Dispose()
                        Catch
                        End Try
                        cdSource = Nothing

                    End If
                    If cdTarget IsNot Nothing Then
                        Try
                            cdTarget.Dispose()
                        Catch
                        End Try
                        cdTarget = Nothing
                    End If

                    If oE IsNot Nothing Then Throw oE
                    Exit Sub


                End Try

            End If

        End If

        Try
            ' Without overwrite an existing target is refused and left as it is.
            If Not bOverwrite AndAlso System.IO.File.Exists(sTarget) Then Throw New IOException("The file '" & sTarget & "' already exists.")
            ' The target is opened up to three times, 50 ms apart. Once it opens, nAttempts is zeroed, so
            ' a failed write is never retried. If all three opens fail, the last error is raised.
            Dim nAttempts As Integer = 3
            While nAttempts > 0
                Dim bCopySuccessful As Boolean = False

                Dim oFS As FileStream = Nothing
                Try
                    ' FileMode.Create makes a new target or truncates an existing one, and
                    ' FileShare.ReadWrite lets others open it during the write.
                    oFS = IO.File.Open(sTarget, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    bCopySuccessful = True
                Catch
                    ' On the third failed open the exception goes on to the outer Catch; earlier
                    ' failures fall through to the 50 ms wait. With counts 3 and 2 the code waits
                    ' and with 1 it raises, so there are at most two waits, about 100 ms.
                    If nAttempts = 1 Then Throw
                End Try
                If oFS IsNot Nothing Then
                    Try
                        nAttempts = 0
                        Dim nWritten As Integer = 0

                        Dim bOverTime As Boolean = False
                        ' Full 1,000,000-byte chunks are written while more than one chunk
                        ' remains, which leaves the last 1 to 1,000,000 bytes for the step below.
                        ' With 2,500,000 bytes the loop writes at 0 and at 1,000,000, stops at
                        ' 2,000,000, and the final write takes 500,000. With 2,000,000 bytes it
                        ' writes once and the final write takes the second million. Below
                        ' 1,000,000 the bound is negative and only the final write runs.
                        While (nWritten < bytes.Length - (1000000))
                            Dim nNow As Long = DateTime.Now.Ticks
                            Dim oElapsed As TimeSpan = TimeSpan.FromTicks(nNow - nStart)
                            If oElapsed.TotalMilliseconds > oTimeOut.TotalMilliseconds Then
                                bCopySuccessful = False
                                Exit While
                            End If


                            If FastCopyThread Is Nothing Then
                                bCopySuccessful = False
                                Exit While
                            End If

                            If FastCopyThread IsNot Threading.Thread.CurrentThread() Then
                                bCopySuccessful = False
                                Exit While
                            End If

                            Dim nMS As Integer = 0
                            RaiseEvent GetStopwatchMilliseconds(nMS)
                            If nMS >= 5000 Then
                                bCopySuccessful = False
                                Exit While
                            End If

                            oFS.Write(bytes, nWritten, 1000000)
                            nWritten = nWritten + 1000000
                        End While
                        ' The final write repeats the four stop checks, so a stop that arrives
                        ' after the last full chunk still empties the target.
                        If nWritten < bytes.Length Then
                            Dim nNow As Long = DateTime.Now.Ticks
                            Dim oElapsed As TimeSpan = TimeSpan.FromTicks(nNow - nStart)
                            If oElapsed.TotalMilliseconds > oTimeOut.TotalMilliseconds Then
                                bCopySuccessful = False

                            ElseIf FastCopyThread Is Nothing Then
                                bCopySuccessful = False

                            ElseIf FastCopyThread IsNot Threading.Thread.CurrentThread() Then
                                bCopySuccessful = False

                            Else
                                Dim nMS As Integer = 0
                                RaiseEvent GetStopwatchMilliseconds(nMS)
                                If nMS >= 5000 Then
                                    bCopySuccessful = False
                                Else
                                    oFS.Write(bytes, nWritten, bytes.Length - nWritten)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        oE = ex
                        bCopySuccessful = False
                    End Try

                    Try
                        oFS.Close()
                    Catch

                    End Try
                    Try
                        oFS.Dispose()
                    Catch

                    End Try
                    oFS = Nothing


                    If Not bCopySuccessful Then

                        ' A stopped or failed write truncates the target to zero length so no
                        ' partial content is left, and is then raised through the outer Catch,
                        ' as is an error of the truncation itself.
                        IO.File.WriteAllText(sTarget, String.Empty)
                        Throw If(oE, New OperationCanceledException("The copy to " & sTarget & " was stopped before the target was written."))
                    Else
                        nAttempts = 0
                    End If
                End If

                ' Only a failed open reaches the retry. A written target exits here, and a failed
                ' write has already thrown.
                If bCopySuccessful Then Exit While
                nAttempts = nAttempts - 1
                Threading.Thread.Sleep(50)
            End While


        Catch ex As Exception
            ' Every error of the write phase, whether from the existence test, the open, a write
            ' or the truncation, is logged with both paths when asked, falling back to a plain
            ' log. It is rethrown after the impersonations are released.
            oE = ex
            Try
                If bLogError Then LogError(ex, "File Copy Error: - " & sSource & " to " & sTarget)
            Catch
                Try
                    If bLogError Then LogError(ex)
                Catch
                End Try
            End Try
            If cdSource IsNot Nothing Then
                Try
                    cdSource.Dispose()
                Catch
                End Try
                cdSource = Nothing
            End If
            If cdTarget IsNot Nothing Then
                Try
                    cdTarget.Dispose()
                Catch
                End Try
                cdTarget = Nothing
            End If

            If oE IsNot Nothing Then Throw oE
            Exit Sub

        End Try


        ' On success both impersonations end here. cdSource is already Nothing after the identity
        ' switch, so only the target one is disposed.
        If cdSource IsNot Nothing Then
            Try
                cdSource.Dispose()
            Catch
            End Try
            cdSource = Nothing
        End If
        If cdTarget IsNot Nothing Then
            Try
                cdTarget.Dispose()
            Catch
            End Try
            cdTarget = Nothing
        End If

        ' Any error recorded but not yet raised is thrown as the last step.
        If oE IsNot Nothing Then Throw oE

        Return
    End Sub


#End Region
End Class
