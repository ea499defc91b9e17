Option Strict On

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.AccessControl
Imports System.Threading

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' Performs a large file binary copy
    ''' Writes out in chunks of 20MB and unloads memory
    ''' </summary>
    ''' <param name="sSource">fully qualified source path with filename</param>
    ''' <param name="bSourceAsCDUser">specifies whether or not to impersonate the CDUser to access the source path</param>
    ''' <param name="sTarget">fully qualified target path with filename</param>
    ''' <param name="bTargetAsCDUser">specifies whether or not to impersonate the CDUser to write to the target path</param>
    ''' <param name="bOverwrite">specifies whether or not to overwrite the destination file if it exists</param>
    ''' <param name="bLogError">indicates if errors should be logged before being passed back to the caller</param>
    ''' <remarks>When Source is TSC Enclosed Disk ClientDocumentsSecurityUser variables, including setting of
    ''' ClientDocumentsSecurityUserPassword, ClientDocumentsSecurityUserDomain and ClientDocumentsSecurityUserCertificatePath must
    ''' already have been set accordingly before calling this method.
    ''' When Target is TSC Enclosed Disk ClientDocumentsSecurityUser variables, including setting of
    ''' ClientDocumentsSecurityUserPassword, ClientDocumentsSecurityUserDomain and ClientDocumentsSecurityUserCertificatePath must
    ''' already have been set accordingly before calling this method. Normally where source and target are really on the same network
    ''' share then you would need to set ClientDocumentsSecurityUser variables for both.</remarks>
    Friend Shared Sub LargeFileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByVal bLogError As Boolean)
        Dim eEx As System.Exception = Nothing
        Dim oSourceIC, oTargetIC As ImpersonationClass
        Dim fbBuffer() As Byte = {}
        oSourceIC = New ImpersonationClass(sSource)
        oTargetIC = New ImpersonationClass(sTarget)

        ' Both checks use the instances built from the real paths. When MustImpersonate is set for
        ' a side that is to run as the CD user, the method returns at once without copying,
        ' logging or throwing.
        If bSourceAsCDUser AndAlso oSourceIC.MustImpersonate Then
            Exit Sub
        End If
        If bTargetAsCDUser AndAlso oTargetIC.MustImpersonate Then
            Exit Sub
        End If

        ' Both contexts are started before any stream opens and stay active until the final
        ' Dispose calls. A CD user context is built from String.Empty, so it is not tied to either
        ' path.
        If bSourceAsCDUser Then
            oSourceIC = New ImpersonationClass(String.Empty)
            oSourceIC.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            oSourceIC.StartImpersonation()
        End If
        If bTargetAsCDUser Then
            oTargetIC = New ImpersonationClass(String.Empty)
            oTargetIC.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            oTargetIC.StartImpersonation()
        End If

        ' Every failure path below follows the same order: record eEx, log it if asked, dispose
        ' both impersonation objects, then throw. This releases the identity before the exception
        ' leaves the method.
        If String.IsNullOrEmpty(sSource) Then
            Try
                Dim eInnerEx As New System.Exception("No Source specified")
                eEx = eInnerEx
                If bLogError Then
                    LogError(eInnerEx, String.Empty)
                End If
            Catch
            End Try
            If oSourceIC IsNot Nothing Then
                Try
                    oSourceIC.Dispose()
                Catch
                End Try
                oSourceIC = Nothing
            End If
            If oTargetIC IsNot Nothing Then
                Try
                    oTargetIC.Dispose()
                Catch
                End Try
                oTargetIC = Nothing
            End If
            If eEx IsNot Nothing Then
                Throw eEx
            End If
            Exit Sub
        End If

        If String.IsNullOrEmpty(sTarget) Then
            Try
                Dim eInnerEx As New System.Exception("No Target specified")
                eEx = eInnerEx
                If bLogError Then
                    LogError(eInnerEx, String.Empty)
                End If
            Catch
            End Try
            If oSourceIC IsNot Nothing Then
                Try
                    oSourceIC.Dispose()
                Catch
                End Try
                oSourceIC = Nothing
            End If
            If oTargetIC IsNot Nothing Then
                Try
                    oTargetIC.Dispose()
                Catch
                End Try
                oTargetIC = Nothing
            End If
            If eEx IsNot Nothing Then
                Throw eEx
            End If
            Exit Sub
        End If

        'we don't work with previous versions into a history sub-folder
        Dim bTargetExists As Boolean = False
        ' With bOverwrite False, no delete happens here, and an existing target is refused below.
        If bOverwrite Then
            Try
                bTargetExists = File.Exists(sTarget)
            Catch ex As System.Exception
                Try
                    eEx = ex
                    If bLogError Then
                        LogError(ex, String.Empty)
                    End If
                Catch

                End Try
                If oSourceIC IsNot Nothing Then
                    Try
                        oSourceIC.Dispose()
                    Catch
                    End Try
                    oSourceIC = Nothing
                End If
                If oTargetIC IsNot Nothing Then
                    Try
                        oTargetIC.Dispose()
                    Catch
                    End Try
                    oTargetIC = Nothing
                End If
                If eEx IsNot Nothing Then
                    Throw eEx
                End If
                Return
            End Try

        End If
        If bTargetExists Then
            If bOverwrite Then
                Try
                    ' The old target is deleted before any source byte is read, so a later failure
                    ' leaves neither the old nor the new file.
                    NetworkSecurity.DeleteFileHard(sTarget) ' no history and no pausing
                Catch ex As System.Exception
                    Try
                        eEx = ex
                        If bLogError Then
                            LogError(ex, String.Empty)
                        End If
                    Catch

                    End Try
                    If oSourceIC IsNot Nothing Then
                        Try
                            oSourceIC.Dispose()
                        Catch
                        End Try
                        oSourceIC = Nothing
                    End If
                    If oTargetIC IsNot Nothing Then
                        Try
                            oTargetIC.Dispose()
                        Catch
                        End Try
                        oTargetIC = Nothing
                    End If
                    If eEx IsNot Nothing Then
                        Throw eEx
                    End If
                    Return
                End Try
            End If
        End If

        'Read source and write to destination
        Try
            ' Without overwrite an existing target is refused and left as it is.
            If Not bOverwrite AndAlso File.Exists(sTarget) Then Throw New IOException("The file '" & sTarget & "' already exists.")

            Dim fsSource As FileStream = Nothing
            Dim brReader As BinaryReader = Nothing
            Dim oSourceInfo As FileInfo = Nothing
            Dim iSourceLength As Long = 0
            Try
                oSourceInfo = New FileInfo(sSource)
            Catch

            End Try
            If oSourceInfo IsNot Nothing Then
                ' FileInfo.Length throws FileNotFoundException for a missing source, which lands
                ' in the outer Catch and is rethrown.
                iSourceLength = oSourceInfo.Length
            End If
            ' A zero length, or a FileInfo that could not be built, gives an empty target.
            If iSourceLength = 0 Then
                fbBuffer = New Byte() {}
                File.Open(sTarget, FileMode.Create, FileAccess.Write, FileShare.ReadWrite).Dispose()
            Else
                Try
                    ' FileShare.ReadWrite lets the copy proceed while another process still has
                    ' the source open for writing. An open failure leaves fsSource as Nothing
                    ' and is raised once the streams are closed.
                    fsSource = New FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Catch ex As System.Exception
                    eEx = ex
                End Try
                Dim bResult As Boolean = False
                Dim fsTarget As FileStream = Nothing
                Try
                    ' Create writes from position 0 into an emptied file. FileShare.ReadWrite keeps
                    ' other readers and writers of the target from blocking this open.
                    fsTarget = File.Open(sTarget, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    bResult = True
                Catch ex As System.Exception
                    eEx = ex
                End Try

                Try
                    ' A BinaryReader cannot be built over Nothing. That exception is swallowed and
                    ' leaves brReader as Nothing, which the next check catches.
                    brReader = New BinaryReader(fsSource)
                Catch

                End Try
                ' With no source stream or reader, the loop is skipped, and the target opened
                ' above is deleted again below.
                If fsSource Is Nothing OrElse brReader Is Nothing Then
                    bResult = False
                End If
                If bResult Then
                    ' process each chunk as a separate buffer
                    Do While iSourceLength > 0
                        If fsSource IsNot Nothing Then
                            If brReader IsNot Nothing Then
                                Try
                                    ' Worked example: a 45,000,000 byte source is read as
                                    ' 20,000,000, then 20,000,000, then 5,000,000, giving three
                                    ' writes. Only one chunk is held in memory at a time.
                                    If iSourceLength > 20000000 Then
                                        fbBuffer = brReader.ReadBytes(20000000) ' 20MB chunks (Readbytes handles larger than integer)
                                        iSourceLength -= 20000000
                                    Else
                                        fbBuffer = brReader.ReadBytes(CInt(iSourceLength))
                                        iSourceLength = 0
                                    End If
                                Catch ex As System.Exception
                                    fbBuffer = New Byte() {}
                                    ' A failed read ends the copy, and the target is deleted below.
                                    eEx = ex
                                    bResult = False
                                    Exit Do
                                End Try
                                If fsTarget IsNot Nothing Then
                                    Try
                                        fsTarget.Write(fbBuffer, 0, fbBuffer.Length)
                                    Catch ex As System.Exception
                                        ' The loop keeps reading after a failed write so the
                                        ' source is consumed to the end. bResult False then
                                        ' triggers the delete below.
                                        eEx = ex
                                        bResult = False
                                    End Try
                                End If
                            End If
                        End If
                    Loop
                End If
                Try
                    If fsTarget IsNot Nothing Then
                        fsTarget.Close()
                    End If
                Catch

                End Try
                Try
                    If fsTarget IsNot Nothing Then
                        fsTarget.Dispose()
                    End If
                Catch

                End Try
                fsTarget = Nothing
                ' The target is removed when it could not be opened, the source stream or reader
                ' is missing, or any chunk read or write failed, so a failed copy leaves no file
                ' behind. A failure of this delete is swallowed; the failure of the copy is raised
                ' once the streams are closed.
                If Not bResult Then
                    Try
                        If File.Exists(sTarget) Then
                            DeleteFileHard(sTarget)
                        End If
                    Catch

                    End Try
                End If
            End If
            ' Closing the BinaryReader also closes fsSource, so the later Close and Dispose on
            ' fsSource are repeats and are wrapped in their own Try blocks.
            If brReader IsNot Nothing Then
                Try
                    brReader.Close()
                Catch

                End Try
                Try
                    brReader.Dispose()
                Catch

                End Try
                brReader = Nothing
            End If
            If fsSource IsNot Nothing Then
                Try
                    fsSource.Close()
                Catch

                End Try
                Try
                    fsSource.Dispose()
                Catch

                End Try
                fsSource = Nothing
            End If
            oSourceInfo = Nothing
            If eEx IsNot Nothing Then Throw eEx
        Catch ex As System.Exception
            Try
                eEx = ex
                If bLogError Then
                    LogError(ex, "trying to read source file")
                End If
            Catch

            End Try
            If oSourceIC IsNot Nothing Then
                Try
                    oSourceIC.Dispose()
                Catch
                End Try
                oSourceIC = Nothing
            End If
            If oTargetIC IsNot Nothing Then
                Try
                    oTargetIC.Dispose()
                Catch
                End Try
                oTargetIC = Nothing
            End If
            If eEx IsNot Nothing Then
                Throw eEx
            End If
            Return
            ' mostly raising an error to a caller that is more interested in if something was copied
        End Try

        If oSourceIC IsNot Nothing Then
            Try
                oSourceIC.Dispose()
            Catch
            End Try
            oSourceIC = Nothing
        End If
        If oTargetIC IsNot Nothing Then
            Try
                oTargetIC.Dispose()
            Catch
            End Try
            oTargetIC = Nothing
        End If

        If eEx IsNot Nothing Then
            Throw eEx
        End If
    End Sub

    ''' <summary>
    ''' Performs a binary copy
    ''' </summary>
    ''' <param name="sSource">fully qualified source path with filename</param>
    ''' <param name="bSourceAsCDUser">specifies whether or not to impersonate the CDUser to access the source path</param>
    ''' <param name="sTarget">fully qualified target path with filename</param>
    ''' <param name="bTargetAsCDUser">specifies whether or not to impersonate the CDUser to write to the target path</param>
    ''' <param name="bOverwrite">specifies whether or not to overwrite the destination file if it exists</param>
    ''' <param name="bLogError">indicates if errors should be logged before being passed back to the caller</param>
    ''' <remarks>When Source is TSC Enclosed Disk ClientDocumentsSecurityUser variables, including setting of
    ''' ClientDocumentsSecurityUserPassword, ClientDocumentsSecurityUserDomain and ClientDocumentsSecurityUserCertificatePath must
    ''' already have been set accordingly before calling this method.
    ''' When Target is TSC Enclosed Disk ClientDocumentsSecurityUser variables, including setting of
    ''' ClientDocumentsSecurityUserPassword, ClientDocumentsSecurityUserDomain and ClientDocumentsSecurityUserCertificatePath must
    ''' already have been set accordingly before calling this method. Normally where source and target are really on the same network
    ''' share then you would need to set ClientDocumentsSecurityUser variables for both.</remarks>
    Friend Shared Sub FileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByVal bLogError As Boolean)
        Dim eEx As System.Exception = Nothing
        Dim oSourceIC, oTargetIC As ImpersonationClass
        Dim fbBuffer() As Byte = {}
        oSourceIC = New ImpersonationClass(sSource)
        oTargetIC = New ImpersonationClass(sTarget)

        ' Only the source side is checked here. The target-side MustImpersonate check runs after
        ' the source has been read, so a target that fails it still returns silently, but only
        ' after the read.
        If bSourceAsCDUser Then
            If oSourceIC.MustImpersonate Then
                Exit Sub
            End If
            ' The source context is ended below before the target context starts, so in this
            ' method the two identities never overlap.
            oSourceIC = New ImpersonationClass(String.Empty)
            oSourceIC.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            oSourceIC.StartImpersonation()
        End If

        If String.IsNullOrEmpty(sSource) Then
            Try
                Dim eInnerEx As New System.Exception("No Source specified")
                eEx = eInnerEx
                If bLogError Then
                    LogError(eInnerEx, String.Empty)
                End If
            Catch
            End Try
            If oSourceIC IsNot Nothing Then
                Try
                    oSourceIC.Dispose()
                Catch
                End Try
                oSourceIC = Nothing
            End If
            If oTargetIC IsNot Nothing Then
                Try
                    oTargetIC.Dispose()
                Catch
                End Try
                oTargetIC = Nothing
            End If
            If eEx IsNot Nothing Then
                Throw eEx
            End If
            Exit Sub
        End If

        'Read source and write to destination
        Try

            Dim fsSource As FileStream = Nothing
            Dim brReader As BinaryReader = Nothing
            Dim oSourceInfo As FileInfo = Nothing
            Dim iSourceLength As Integer = 0
            Try
                oSourceInfo = New FileInfo(sSource)
            Catch

            End Try
            If oSourceInfo IsNot Nothing Then
                iSourceLength = CInt(oSourceInfo.Length)
            End If
            ' An empty buffer still reaches the write loop, so a zero-length source produces a
            ' zero-length target.
            If iSourceLength = 0 Then
                fbBuffer = New Byte() {}
            Else
                Try
                    fsSource = New FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Catch ex As System.Exception
                    eEx = ex
                End Try
                If fsSource IsNot Nothing Then
                    Try
                        brReader = New BinaryReader(fsSource)
                    Catch

                    End Try
                    If brReader IsNot Nothing Then
                        Try
                            ' The whole file is held in one buffer, bounded by Integer and by
                            ' available memory. An open or read failure is raised once the
                            ' streams are closed, before the target is touched.
                            fbBuffer = brReader.ReadBytes(iSourceLength)
                        Catch ex As System.Exception
                            eEx = ex
                            fbBuffer = New Byte() {}
                        End Try
                    End If
                End If
            End If
            If brReader IsNot Nothing Then
                Try
                    brReader.Close()
                Catch

                End Try
                Try
                    brReader.Dispose()
                Catch

                End Try
                brReader = Nothing
            End If
            If fsSource IsNot Nothing Then
                Try
                    fsSource.Close()
                Catch

                End Try
                Try
                    fsSource.Dispose()
                Catch

                End Try
                fsSource = Nothing
            End If
            oSourceInfo = Nothing
            If eEx IsNot Nothing Then Throw eEx
        Catch ex As System.Exception
            Try
                eEx = ex
                If bLogError Then
                    LogError(ex, "trying to read source file")
                End If
            Catch

            End Try
            If oSourceIC IsNot Nothing Then
                Try
                    oSourceIC.Dispose()
                Catch
                End Try
                oSourceIC = Nothing
            End If
            If oTargetIC IsNot Nothing Then
                Try
                    oTargetIC.Dispose()
                Catch
                End Try
                oTargetIC = Nothing
            End If
            If eEx IsNot Nothing Then
                Throw eEx
            End If
            Return
            ' mostly raising an error to a caller that is more interested in if something was copied
        End Try

        ' The source identity is released before the target identity starts. The read must finish
        ' first because the buffer is all that carries data across the switch.
        If oSourceIC IsNot Nothing Then
            Try
                oSourceIC.Dispose()
            Catch
            End Try
            oSourceIC = Nothing
        End If


        'Write out again checking for a File Lock
        If bTargetAsCDUser Then
            If oTargetIC.MustImpersonate Then
                Exit Sub
            End If
            oTargetIC = New ImpersonationClass(String.Empty)
            oTargetIC.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            oTargetIC.StartImpersonation()
        End If

        If String.IsNullOrEmpty(sTarget) Then
            Try
                Dim eInnerEx As New System.Exception("No Target specified")
                eEx = eInnerEx
                If bLogError Then
                    LogError(eInnerEx, String.Empty)
                End If
            Catch
            End Try
            If oSourceIC IsNot Nothing Then
                Try
                    oSourceIC.Dispose()
                Catch
                End Try
                oSourceIC = Nothing
            End If
            If oTargetIC IsNot Nothing Then
                Try
                    oTargetIC.Dispose()
                Catch
                End Try
                oTargetIC = Nothing
            End If
            If eEx IsNot Nothing Then
                Throw eEx
            End If
            Exit Sub
        End If

        'we don't work with previous versions into a history sub-folder
        Dim bTargetExists As Boolean = False
        If bOverwrite Then
            Try
                bTargetExists = File.Exists(sTarget)
            Catch ex As System.Exception
                Try
                    eEx = ex
                    If bLogError Then
                        LogError(ex, String.Empty)
                    End If
                Catch

                End Try
                If oSourceIC IsNot Nothing Then
                    Try
                        oSourceIC.Dispose()
                    Catch
                    End Try
                    oSourceIC = Nothing
                End If
                If oTargetIC IsNot Nothing Then
                    Try
                        oTargetIC.Dispose()
                    Catch
                    End Try
                    oTargetIC = Nothing
                End If
                If eEx IsNot Nothing Then
                    Throw eEx
                End If
                Return
            End Try

        End If
        If bTargetExists Then
            If bOverwrite Then
                Try
                    NetworkSecurity.DeleteFileHard(sTarget) ' no history and no pausing
                Catch ex As System.Exception
                    Try
                        eEx = ex
                        If bLogError Then
                            LogError(ex, String.Empty)
                        End If
                    Catch

                    End Try
                    If oSourceIC IsNot Nothing Then
                        Try
                            oSourceIC.Dispose()
                        Catch
                        End Try
                        oSourceIC = Nothing
                    End If
                    If oTargetIC IsNot Nothing Then
                        Try
                            oTargetIC.Dispose()
                        Catch
                        End Try
                        oTargetIC = Nothing
                    End If
                    If eEx IsNot Nothing Then
                        Throw eEx
                    End If
                    Return
                End Try
            End If
        End If

        ' should avoid network file locking issues
        Try
            ' Without overwrite an existing target is refused and left as it is.
            If Not bOverwrite AndAlso File.Exists(sTarget) Then Throw New IOException("The file '" & sTarget & "' already exists.")
            ' Up to three opens and writes, with a 50 ms pause after each failure, including the
            ' last one, so about 150 ms of waiting at most. A failed write reopens the file and
            ' writes again from position 0.
            Dim iAttempts As Integer = 3
            Do While iAttempts > 0
                Dim bResult As Boolean = False
                Dim fsTarget As FileStream = Nothing
                Try
                    fsTarget = File.Open(sTarget, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    bResult = True
                Catch ex As System.Exception
                    eEx = ex
                End Try
                If fsTarget IsNot Nothing Then
                    ' did open so write out
                    Try
                        fsTarget.Write(fbBuffer, 0, fbBuffer.Length)
                    Catch ex As System.Exception
                        eEx = ex
                        bResult = False
                    End Try
                    Try
                        fsTarget.Close()
                    Catch

                    End Try
                    Try
                        fsTarget.Dispose()
                    Catch

                    End Try
                    fsTarget = Nothing
                End If
                ' A success clears the error of an earlier attempt. After three failed attempts
                ' the last error is raised below the loop.
                If bResult Then
                    eEx = Nothing
                    Exit Do
                End If
                iAttempts -= 1
                System.Threading.Thread.Sleep(50)
            Loop
            If eEx IsNot Nothing Then Throw eEx
        Catch ex As System.Exception
            eEx = ex
            Try
                If bLogError Then
                    ' If building the message with the paths or logging it fails, logging is tried
                    ' again without context so the error is still recorded.
                    LogError(ex, "File Copy Error: - " + sSource + " to " + sTarget)
                End If
            Catch
                Try
                    If bLogError Then
                        LogError(ex, String.Empty)
                    End If
                Catch

                End Try
            End Try
            If oSourceIC IsNot Nothing Then
                Try
                    oSourceIC.Dispose()
                Catch
                End Try
                oSourceIC = Nothing
            End If
            If oTargetIC IsNot Nothing Then
                Try
                    oTargetIC.Dispose()
                Catch
                End Try
                oTargetIC = Nothing
            End If
            If eEx IsNot Nothing Then
                Throw eEx
            End If
            Return
        End Try

        If oSourceIC IsNot Nothing Then
            Try
                oSourceIC.Dispose()
            Catch
            End Try
            oSourceIC = Nothing
        End If
        If oTargetIC IsNot Nothing Then
            Try
                oTargetIC.Dispose()
            Catch
            End Try
            oTargetIC = Nothing
        End If

        If eEx IsNot Nothing Then
            Throw eEx
        End If

    End Sub

    ''' <summary>
    ''' Performs a binary copy
    ''' </summary>
    ''' <param name="sSource">fully qualified source path with filename</param>
    ''' <param name="bSourceAsCDUser">specifies whether or not to impersonate the CDUser to access the source path</param>
    ''' <param name="sTarget">fully qualified target path with filename</param>
    ''' <param name="bTargetAsCDUser">specifies whether or not to impersonate the CDUser to write to the target path</param>
    ''' <param name="bOverwrite">specifies whether or not to overwrite the destination file if it exists</param>
    ''' <remarks>When Source is TSC Enclosed Disk ClientDocumentsSecurityUser variables, including setting of
    ''' ClientDocumentsSecurityUserPassword, ClientDocumentsSecurityUserDomain and ClientDocumentsSecurityUserCertificatePath must
    ''' already have been set accordingly before calling this method.
    ''' When Target is TSC Enclosed Disk ClientDocumentsSecurityUser variables, including setting of
    ''' ClientDocumentsSecurityUserPassword, ClientDocumentsSecurityUserDomain and ClientDocumentsSecurityUserCertificatePath must
    ''' already have been set accordingly before calling this method. Normally where source and target are really on the same network
    ''' share then you would need to set ClientDocumentsSecurityUser variables for both.</remarks>
    Friend Shared Sub FileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean)
        ' Logging defaults to on.
        FileCopy(sSource, bSourceAsCDUser, sTarget, bTargetAsCDUser, bOverwrite, True)
    End Sub
    ''' <summary>
    ''' Performs a binary copy
    ''' </summary>
    ''' <param name="sSource">fully qualified source path with filename</param>
    ''' <param name="sTarget">fully qualified target path with filename</param>
    ''' <param name="bOverwrite">specifies whether or not to overwrite the destination file if it exists</param>
    ''' <param name="bLogError">indicates if errors should be logged before being passed back to the caller</param>
    ''' <remarks>Used from main EvlaVel services when universal ClientDocuments variables have yet to be set for ClientDocumentsSecurityUser.</remarks>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean, ByVal bLogError As Boolean)
        ' Both sides run under the current identity through StartImpersonation with no
        ' credentials, so the ClientDocumentsSecurity values are not needed.
        FileCopy(sSource, False, sTarget, False, bOverwrite, bLogError)
    End Sub
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean, ByVal oTimeout As System.TimeSpan, ByVal bLogError As Boolean)
        ' Passes the timeout through unchanged, with neither side run as the CD user.
        FileCopy(sSource, False, sTarget, False, bOverwrite, oTimeout, bLogError)
    End Sub
    ''' <summary>
    ''' Performs a binary copy
    ''' </summary>
    ''' <param name="sSource">fully qualified source path with filename</param>
    ''' <param name="sTarget">fully qualified target path with filename</param>
    ''' <param name="bOverwrite">specifies whether or not to overwrite the destination file if it exists</param>
    ''' <remarks>Used from main EvlaVel services when universal ClientDocuments variables have yet to be set for ClientDocumentsSecurityUser.</remarks>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean)
        ' Neither side runs as the CD user, and errors are logged.
        FileCopy(sSource, False, sTarget, False, bOverwrite, True)
    End Sub

    ''' <summary>
    ''' Performs a large file binary copy (large files binary read and write incrementally)
    ''' </summary>
    ''' <param name="sSource">fully qualified source path with filename</param>
    ''' <param name="sTarget">fully qualified target path with filename</param>
    ''' <param name="bOverwrite">specifies whether or not to overwrite the destination file if it exists</param>
    ''' <remarks>Used from main EvlaVel services when universal ClientDocuments variables have yet to be set for ClientDocumentsSecurityUser.</remarks>
    Public Shared Sub LargeFileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean)
        ' Neither side runs as the CD user, and errors are logged.
        LargeFileCopy(sSource, False, sTarget, False, bOverwrite, True)
    End Sub

    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String)
        ' bOverwrite False: an existing target is refused and left as it is.
        FileCopy(sSource, sTarget, False)
    End Sub

    Public Shared Sub LargeFileCopy(ByVal sSource As String, ByVal sTarget As String)
        ' bOverwrite False: an existing target is refused and left as it is.
        LargeFileCopy(sSource, sTarget, False)
    End Sub

    Public Shared Sub FileMove(ByVal sSource As String, ByVal sTarget As String)
        ' Overwrite is forced on. The source is deleted only when FileCopy returns without
        ' throwing, and that copy logs its own errors.
        NetworkSecurity.FileCopy(sSource, sTarget, True)
        DeleteFileHard(sSource)
    End Sub

    ''' <summary>
    ''' Handles situations when a file may not deleted due to lingering file system locks. Builds in hard copy when local file does not initially copy
    ''' </summary>
    ''' <remarks>No error handling in DeleteFileHard, application specific error handling should be invoked by the calling application</remarks>
    Public Shared Sub DeleteFileHard(ByVal sPath As String)
        ' The True is passed on as it stands. Errors from the delete are left to the caller, as
        ' the remarks state.
        DeleteFileHard(sPath, True)
    End Sub

End Class
