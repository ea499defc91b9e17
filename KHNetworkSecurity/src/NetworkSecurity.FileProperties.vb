' Wraps System.IO file queries and updates (size, creation, access and write times, lock and read
' probes) so each one runs inside an ImpersonationClass object built from the target path. Every
' method in the file properties region has the same shape: it constructs that object, calls
' StartImpersonation, and rejects an empty path by logging and throwing. It then makes one file
' call while holding any exception in oEx, disposes the object, and finally rethrows the held
' exception or returns the result. Disposal therefore happens on both the success and failure
' paths before control leaves. FileUsesNetworkSecurity does not call StartImpersonation; it only
' reads the MustImpersonate flag.
Imports System.IO
Imports System.Security.Cryptography
Imports KHCommonControls
Imports GalvoNix

Partial Public Class NetworkSecurity
#Region " File Properties "
    ''' <summary>
    ''' Returns the size in bytes reported by FileInfo.Length. The ImpersonationClass object is
    ''' created and started before the path is checked, which is why the empty-path branch has to
    ''' dispose it too.
    ''' </summary>
    Public Shared Function FileLength(ByVal sPath As String) As Long
        Dim rValue As Long
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        ' An empty or Nothing path never reaches FileInfo. Instead a plain Exception with "No path
        ' specified" is logged and thrown, so callers see that exception rather than the
        ' ArgumentException FileInfo would raise for an empty string.
        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                ' LogError failures are swallowed so a failing logger cannot hide the validation
                ' error.
                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            ' Disposing here ends the session before the throw; a failure inside Dispose is
            ' ignored so it cannot replace oErr as the error the caller sees.
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        ' rValue starts at 0 but is returned only when Length succeeds; on any failure the held
        ' exception is thrown instead.
        rValue = 0

        ' Any exception from FileInfo is stored in oEx instead of propagating at once, so the
        ' session below is disposed first. Examples are FileNotFoundException for a missing file
        ' or for a path that names a directory.
        Try
            Dim oFile As New FileInfo(sPath)

            rValue = oFile.Length
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        ' The caller receives the original exception object, thrown only after the session has
        ' been disposed.
        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' Returns the creation time in local time, so the value shifts with the time zone of the
    ''' machine running the code, unlike FileGetCreationTimeUtc.
    ''' </summary>
    Public Shared Function FileGetCreationTime(ByVal sPath As String) As Date
        Dim rValue As Date
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        ' File.GetCreationTime is the only call made between StartImpersonation and Dispose; its
        ' exception is held so disposal still runs.
        Try
            rValue = File.GetCreationTime(sPath)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' Same flow as FileGetCreationTime, but the Date comes back with Kind Utc, so calls made on
    ''' machines in different time zones return the same value for the same file.
    ''' </summary>
    Public Shared Function FileGetCreationTimeUtc(ByVal sPath As String) As Date
        Dim rValue As Date
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        Try
            ' A failure here, such as a missing or inaccessible file, is held in oEx and rethrown
            ' after disposal.
            rValue = File.GetCreationTimeUtc(sPath)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' Writes the creation time. An oDate whose Kind is Local or Unspecified is treated as local
    ''' time: 09:00 passed on a UTC+2 machine is stored as 07:00 UTC.
    ''' </summary>
    Public Shared Sub FileSetCreationTime(ByVal sPath As String, ByVal oDate As Date)
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return
        End If

        ' Errors from the write, for example a missing file, are held and rethrown only after the
        ' session is disposed.
        Try
            File.SetCreationTime(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return
    End Sub

    ''' <summary>
    ''' oDate is written as UTC when its Kind is Utc or Unspecified, so 07:00 passed here stores the
    ''' same instant as 09:00 passed to FileSetCreationTime on a UTC+2 machine.
    ''' </summary>
    Public Shared Sub FileSetCreationTimeUtc(ByVal sPath As String, ByVal oDate As Date)
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return
        End If

        Try
            ' The write's exception is held so Dispose always runs before it reaches the caller.
            File.SetCreationTimeUtc(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return
    End Sub

    ''' <summary>
    ''' Returns the last access time in local time, using the same validate, call, dispose, rethrow
    ''' sequence as the other getters.
    ''' </summary>
    Public Shared Function FileGetLastAccessTime(ByVal sPath As String) As Date
        Dim rValue As Date
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        Try
            ' File.GetLastAccessTime is the single call made under the session.
            rValue = File.GetLastAccessTime(sPath)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' UTC counterpart of FileGetLastAccessTime; the returned Date has Kind Utc.
    ''' </summary>
    Public Shared Function FileGetLastAccessTimeUtc(ByVal sPath As String) As Date
        Dim rValue As Date
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        Try
            rValue = File.GetLastAccessTimeUtc(sPath)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' Sets the last access time, treating an oDate of Kind Local or Unspecified as local time, as
    ''' FileSetCreationTime does.
    ''' </summary>
    Public Shared Sub FileSetLastAccessTime(ByVal sPath As String, ByVal oDate As Date)
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return
        End If

        Try
            ' The write's exception is held so the session is disposed before it is rethrown.
            File.SetLastAccessTime(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return
    End Sub

    ''' <summary>
    ''' UTC counterpart of FileSetLastAccessTime; an Unspecified oDate is taken as UTC.
    ''' </summary>
    Public Shared Sub FileSetLastAccessTimeUtc(ByVal sPath As String, ByVal oDate As Date)
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return
        End If

        Try
            File.SetLastAccessTimeUtc(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return
    End Sub

    ''' <summary>
    ''' Returns the last write time in local time, with the same disposal and rethrow order as the
    ''' other getters.
    ''' </summary>
    Public Shared Function FileGetLastWriteTime(ByVal sPath As String) As Date
        Dim rValue As Date
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        Try
            rValue = File.GetLastWriteTime(sPath)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' UTC counterpart of FileGetLastWriteTime; compare these values rather than the local ones
    ''' when checking files across time zones.
    ''' </summary>
    Public Shared Function FileGetLastWriteTimeUtc(ByVal sPath As String) As Date
        Dim rValue As Date
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        Try
            rValue = File.GetLastWriteTimeUtc(sPath)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' Sets the last write time, treating an oDate of Kind Local or Unspecified as local time.
    ''' </summary>
    Public Shared Sub FileSetLastWriteTime(ByVal sPath As String, ByVal oDate As Date)
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return
        End If

        Try
            File.SetLastWriteTime(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return
    End Sub

    ''' <summary>
    ''' UTC counterpart of FileSetLastWriteTime; an Unspecified oDate is taken as UTC.
    ''' </summary>
    Public Shared Sub FileSetLastWriteTimeUtc(ByVal sPath As String, ByVal oDate As Date)
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return
        End If

        Try
            ' The exception is held so the session is disposed first, then rethrown below.
            File.SetLastWriteTimeUtc(sPath, oDate)
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return
    End Sub

    ''' <summary>
    ''' Probes for a lock by trying to open the file for read and write with FileShare.None.
    ''' DebuggerHidden keeps the debugger from stepping into this method, where a failing open is
    ''' the expected outcome for a busy file.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()> Public Shared Function FileIsInUse(ByVal sPath As String) As Boolean
        Dim rValue As Boolean
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        ' False survives only when the exclusive open succeeds.
        rValue = False

        Try
            Dim oFi As FileInfo
            Dim oStream As FileStream = Nothing

            oFi = New FileInfo(sPath)

            Try
                ' Any exception from Open counts as in use, not just sharing violations, so a
                ' missing file or a denied permission also returns True. Example: another process
                ' holds the file open, Open throws IOException, and rValue becomes True.
                oStream = oFi.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Catch oErr As Exception
                rValue = True
            Finally
                ' The probe stream is released at once so the check itself does not leave the file
                ' locked. Close is not guarded, so a Close failure reaches the outer Catch and
                ' becomes the thrown exception.
                If oStream IsNot Nothing Then
                    oStream.Close()

                    Try
                        oStream.Dispose()
                    Catch
                    End Try

                    oStream = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Errors that come from outside Open, such as FileInfo rejecting the path or Close
            ' failing, are held here and rethrown after disposal instead of being read as in use.
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

    ''' <summary>
    ''' Reports whether the file can be opened for reading: True only if File.OpenRead succeeds, and
    ''' an open failure gives False rather than an exception. OpenRead shares only Read, so a file
    ''' another process has open for writing also gives False.
    ''' </summary>
    Public Shared Function TryFileAccess(ByVal sPath As String) As Boolean
        Dim rValue As Boolean
        Dim oEx As Exception = Nothing
        Dim oImp As New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) = True Then
            Try
                Dim oErr As New Exception("No path specified")

                Try
                    LogError(oErr, String.Empty)
                Catch
                End Try

                oEx = oErr
            Catch
            End Try

            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try

                oImp = Nothing
            End If


            If oEx IsNot Nothing Then Throw oEx
            Return Nothing
        End If

        rValue = False

        Try
            Dim oFs As FileStream = Nothing

            Try
                ' rValue is set only after OpenRead returns, so a missing file, a denied
                ' permission or a lock all leave it False.
                oFs = File.OpenRead(sPath)

                rValue = True
            Catch
            End Try

            ' Close and Dispose are each guarded, so releasing the handle cannot turn a True
            ' result into an exception.
            If oFs IsNot Nothing Then
                Try
                    oFs.Close()
                Catch
                End Try

                Try
                    oFs.Dispose()
                Catch
                End Try

                oFs = Nothing
            End If
        Catch ex As Exception
            oEx = ex
        End Try

        If oImp IsNot Nothing Then
            Try
                oImp.Dispose()
            Catch
            End Try

            oImp = Nothing
        End If


        ' Only the empty-path case or an error outside the guarded calls reaches the caller as an
        ' exception.
        If oEx IsNot Nothing Then Throw oEx
        Return rValue
    End Function

#End Region

#Region " Folders Properties "

#End Region

#Region "Helper Funtions"
    ''' <summary>
    ''' This function determines if the path specified is connected to the network. 
    ''' </summary>
    ''' <param name="sPath">Path to check to see if connected to the network.</param>
    ''' <returns>Is the drive connected to the network?</returns>
    Public Shared Function FileUsesNetworkSecurity(ByVal sPath As String) As Boolean
        ' Unlike the other methods, this one does not call StartImpersonation and throws nothing.
        ' A failure while constructing the object or reading MustImpersonate leaves rValue False,
        ' so False means either not needed or not determinable, and an empty path is not checked
        ' here.
        Dim rValue As Boolean = False
        Dim oImp As ImpersonationClass = Nothing

        Try
            oImp = New ImpersonationClass(sPath)
        Catch
        End Try

        ' The object is disposed even though no session was started; errors from Dispose are
        ' ignored so the flag already read is still returned.
        If oImp IsNot Nothing Then
            Try
                rValue = oImp.MustImpersonate
            Catch
            End Try

            Try
                oImp.Dispose()
            Catch
            End Try
        End If

        Return rValue
    End Function

#End Region
End Class
