Imports System.IO
Imports System.Security.AccessControl
Imports System.Text.RegularExpressions
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO.Pipes
Imports KHCommonControls
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports KHObjects

Partial Public Class NetworkSecurity

#Region "Directory Methods"

    ''' <summary>
    ''' Returns the names of files (including their paths) in the specified directory.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>An array of the names of files (including their paths) in the specified directory.</returns>
    Public Shared Function DirectoryGetFiles(ByVal sPath As String) As String()

        ' Errors are held in oException rather than thrown at once. This way the impersonation is
        ' disposed on every path before the caller sees the error.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        ' The impersonation is built from sPath and started before sPath is checked. So it exists
        ' even for a null or empty path, and both branches below must dispose it.
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        ' A null or empty path is logged and raised as a plain Exception with the message "No path
        ' specified". It is never passed on to the IO.Directory call.
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                ' A failure inside LogError is swallowed so that it cannot replace the "No path
                ' specified" error that is raised below.
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                ' Dispose errors are swallowed here and in the later block. This way the error
                ' from the operation itself, if any, is the one the caller receives.
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim sFiles() As String = Nothing
        sFiles = New String() {}

        Try

            ' Any exception, such as a missing folder or denied access, is kept and rethrown only
            ' after the impersonation has been disposed.
            sFiles = IO.Directory.GetFiles(sPath)

        Catch ex As Exception
            oException = ex
        End Try

        ' Disposing comes before the rethrow, so the impersonation is closed whether the call
        ' succeeded or failed.
        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return sFiles

    End Function

    ''' <summary>
    ''' Returns the names of files (including their paths) in the specified directory that match a specified search pattern.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>An array of the names of files (including their paths) in the specified directory.</returns>
    Public Shared Function DirectoryGetFiles(ByVal sPath As String, ByVal searchPattern As String) As String()

        ' Same steps as the single-argument overload: impersonate, reject an empty path, list,
        ' dispose, then rethrow any held error.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim sFiles() As String = Nothing
        sFiles = New String() {}

        Try

            ' searchPattern is passed through unchanged. Only the top folder is searched, so files
            ' in subfolders are not returned.
            sFiles = IO.Directory.GetFiles(sPath, searchPattern)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return sFiles

    End Function

    ''' <summary>
    ''' Returns the names of files (including their paths) in the specified directory that match a specified search pattern, optionally searching subdirectories.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>An array of the names of files (including their paths) in the specified directory.</returns>
    Public Shared Function DirectoryGetFiles(ByVal sPath As String, ByVal searchPattern As String, ByVal searchOption As SearchOption) As String()

        ' Same steps as the other DirectoryGetFiles overloads, with the search depth chosen by the
        ' caller.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim sFiles() As String = Nothing
        sFiles = New String() {}

        Try

            ' With AllDirectories, the whole tree is listed inside the impersonation window. The
            ' full array is built before this returns, which can take long on large shares.
            sFiles = IO.Directory.GetFiles(sPath, searchPattern, searchOption)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return sFiles

    End Function

    ''' <summary> 
    ''' Returns an enumerable collection of file names in a specified path. 
    ''' </summary> 
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param> 
    ''' <returns>An enumerable collection of the names of files (including their paths) in the specified directory.</returns> 
    ''' <remarks> 
    ''' When you use EnumerateFiles, you can start enumerating the collection of names before the whole collection is returned; 
    ''' when you use GetFiles, you must wait for the whole array of names to be returned before you can access the array. 
    ''' Therefore, when you are working with many files and directories, EnumerateFiles can be more efficient. 
    ''' </remarks> 
    Public Shared Function DirectoryEnumerateFiles(ByVal sPath As String) As IEnumerable(Of String)

        ' Same steps as DirectoryGetFiles, but the result is a lazy sequence rather than a
        ' finished array.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim lstFiles As IEnumerable(Of String) = Nothing

        Try

            ' Only the call that creates the sequence sits inside the Try. Errors raised later,
            ' while the caller iterates the result, are not caught or logged by this method.
            lstFiles = IO.Directory.EnumerateFiles(sPath)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return lstFiles

    End Function

    ''' <summary> 
    ''' Returns an enumerable collection of file names in a specified path that match a search pattern. 
    ''' </summary> 
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param> 
    ''' <returns>An enumerable collection of the names of files (including their paths) in the specified directory.</returns> 
    ''' <remarks> 
    ''' When you use EnumerateFiles, you can start enumerating the collection of names before the whole collection is returned; 
    ''' when you use GetFiles, you must wait for the whole array of names to be returned before you can access the array. 
    ''' Therefore, when you are working with many files and directories, EnumerateFiles can be more efficient. 
    ''' </remarks> 
    Public Shared Function DirectoryEnumerateFiles(ByVal sPath As String, ByVal searchPattern As String) As IEnumerable(Of String)

        ' Same steps as the single-argument DirectoryEnumerateFiles, with a search pattern added.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim lstFiles As IEnumerable(Of String) = Nothing

        Try

            ' As in the overload above, only building the sequence is covered by the Try and the
            ' impersonation window. Items read later by the caller fall outside both.
            lstFiles = IO.Directory.EnumerateFiles(sPath, searchPattern)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return lstFiles

    End Function

    ''' <summary> 
    ''' Returns an enumerable collection of file names in a specified path that match a search pattern, optionally searching subdirectories. 
    ''' </summary> 
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param> 
    ''' <returns>An enumerable collection of the names of files (including their paths) in the specified directory.</returns> 
    ''' <remarks> 
    ''' Unlike the other overloads, this one reads the whole collection before it returns, so that subfolders are read 
    ''' under the impersonated account. 
    ''' </remarks> 
    Public Shared Function DirectoryEnumerateFiles(ByVal sPath As String, ByVal searchPattern As String, ByVal searchOption As SearchOption) As IEnumerable(Of String)

        ' Same steps as the other DirectoryEnumerateFiles overloads, with the search depth chosen
        ' by the caller.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim lstFiles As IEnumerable(Of String) = Nothing

        Try

            ' The whole listing is read here, while the impersonation is held, so with
            ' AllDirectories every subfolder is read under that account and an error in a deep
            ' folder is rethrown by this method.
            lstFiles = New List(Of String)(IO.Directory.EnumerateFiles(sPath, searchPattern, searchOption))

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return lstFiles

    End Function

    ''' <summary>
    ''' Gets the names of subdirectories (including their paths).
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory whose subdirectory names are returned. This string is not case-sensitive.</param>
    ''' <returns>An array of strings</returns>
    Public Shared Function DirectoryGetDirectories(ByVal sPath As String) As String()

        ' Same impersonate, check, call, dispose and rethrow steps as the file listing methods,
        ' applied to subfolders.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim sDirs() As String
        sDirs = New String() {}

        Try

            ' A missing folder makes this call throw. The error is held and rethrown after
            ' disposal rather than returning the empty array above.
            sDirs = IO.Directory.GetDirectories(sPath)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return sDirs

    End Function

    ''' <summary>
    ''' Gets the names of subdirectories (including their paths) that match a specified search pattern.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory whose subdirectory names are returned. This string is not case-sensitive.</param>
    ''' <returns>An array of strings</returns>
    Public Shared Function DirectoryGetDirectories(ByVal sPath As String, ByVal searchPattern As String) As String()

        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim sDirs() As String
        sDirs = New String() {}

        Try

            ' Like the overload above, a missing folder raises an error here instead of giving an
            ' empty result.
            sDirs = IO.Directory.GetDirectories(sPath, searchPattern)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return sDirs

    End Function

    ''' <summary>
    ''' Gets the names of subdirectories (including their paths) that match a specified search pattern using a value that determines whether to search all of the subdirectories or only the top directory.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory whose subdirectory names are returned. This string is not case-sensitive.</param>
    ''' <returns>An array of strings, empty if the directory does not exist</returns>
    Public Shared Function DirectoryGetDirectories(ByVal sPath As String, ByVal searchPattern As String, ByVal searchOption As SearchOption) As String()

        ' This overload differs from the other two in how it treats a missing folder; see the
        ' DirectoryExists check below.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim sDirs() As String
        ' This empty array is what callers get when DirectoryExists returns False. It is not
        ' Nothing, so the result can be looped over without a null check.
        sDirs = New String() {}

        Try

            ' Only this overload checks that the folder exists first. For a missing folder it
            ' returns the empty array set above instead of an error. The other
            ' DirectoryGetDirectories overloads let Directory.GetDirectories throw for a missing
            ' folder.
            If DirectoryExists(sPath) Then
                sDirs = IO.Directory.GetDirectories(sPath, searchPattern, searchOption)
            End If

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return sDirs

    End Function

    ''' <summary>
    ''' Returns an enumerable collection of directory names in a specified path.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>An IEnumerable(Of String)</returns>
    Public Shared Function DirectoryEnumerateDirectories(ByVal sPath As String) As IEnumerable(Of String)

        ' Same steps as DirectoryEnumerateFiles, applied to subfolders.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch

                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim lstDirs As IEnumerable(Of String) = Nothing

        Try

            ' Only building the sequence happens here under the Try. Errors met while the caller
            ' iterates are not turned into a logged error by this method.
            lstDirs = IO.Directory.EnumerateDirectories(sPath)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return lstDirs

    End Function

    ''' <summary>
    ''' Returns an enumerable collection of directory names in a specified path that match a search pattern.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>An IEnumerable(Of String)</returns>
    Public Shared Function DirectoryEnumerateDirectories(ByVal sPath As String, ByVal searchPattern As String) As IEnumerable(Of String)

        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim lstDirs As IEnumerable(Of String) = Nothing

        Try

            ' Same rule as the overload above: only creating the sequence is inside the Try.
            lstDirs = IO.Directory.EnumerateDirectories(sPath, searchPattern)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return lstDirs

    End Function

    ''' <summary>
    ''' Returns an enumerable collection of directory names in a specified path that match a search pattern, optionally searching subdirectories.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>An IEnumerable(Of String)</returns>
    Public Shared Function DirectoryEnumerateDirectories(ByVal sPath As String, ByVal searchPattern As String, ByVal searchOption As SearchOption) As IEnumerable(Of String)

        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim lstDirs As IEnumerable(Of String) = Nothing

        Try

            ' Unlike the overloads above, the whole listing is read here, while the impersonation
            ' is held, so subfolders reached through searchOption are read under that account.
            lstDirs = New List(Of String)(IO.Directory.EnumerateDirectories(sPath, searchPattern, searchOption))

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return lstDirs

    End Function

    ''' <summary>
    ''' Returns the creation date and time of the specified folder.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>A System.DateTime structure set to the creation date and time for the specified folder. This value is expressed in local time.</returns>
    Public Shared Function DirectoryGetCreationTime(ByVal sPath As String) As DateTime

        ' Same steps as the listing methods. The value returned is in local time.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim oDate As DateTime = Nothing

        Try

            ' For a folder that does not exist, the library returns its default file time instead
            ' of throwing. Callers cannot tell a missing folder from a real date by an error here.
            oDate = IO.Directory.GetCreationTime(sPath)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return oDate

    End Function

    ''' <summary>
    ''' Returns the creation date and time, in coordinated universal time (UTC), of the specified folder.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <returns>A System.DateTime structure set to the creation date and time for the specified folder. This value is expressed in UTC time.</returns>
    Public Shared Function DirectoryGetCreationTimeUtc(ByVal sPath As String) As DateTime

        ' Same steps as DirectoryGetCreationTime, but the value is returned in UTC.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch
                End Try
                oException = ex
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

            Return Nothing
        End If

        Dim oDate As DateTime = Nothing

        Try

            ' As with the local-time version, a missing folder yields the library's default file
            ' time in UTC rather than an exception.
            oDate = IO.Directory.GetCreationTimeUtc(sPath)

        Catch ex As Exception
            oException = ex
        End Try

        If oImpersonation IsNot Nothing Then
            Try
                oImpersonation.Dispose()
            Catch
            End Try
            oImpersonation = Nothing
        End If

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return oDate

    End Function

    ''' <summary>
    ''' Sets the creation date and time of the specified folder.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <param name="oDate">A DateTime that contains the value to set as the creation date and time of sPath. This value is expressed in local time.</param>
    Public Shared Sub DirectorySetCreationTime(ByVal sPath As String, ByVal oDate As DateTime)

        ' Unlike the functions above, this Sub splits into If and Else. The set call is made only
        ' when sPath is not null or empty.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch

                End Try
                oException = ex
            Catch

            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch

                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

        Else

            Try
                ' oDate is read as local time. Pass UTC values to DirectorySetCreationTimeUtc
                ' instead, or the stored time will be shifted by the local offset.
                IO.Directory.SetCreationTime(sPath, oDate)
            Catch ex As Exception
                oException = ex
            End Try

            ' Disposal comes before the rethrow, as in the functions above, so the impersonation
            ' is closed even when setting the time fails.
            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch

                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets the creation date and time, in coordinated universal time (UTC), of the specified folder.
    ''' </summary>
    ''' <param name="sPath">The relative or absolute path to the directory to search. This string is not case-sensitive.</param>
    ''' <param name="oDate">A DateTime that contains the value to set as the creation date and time of path. This value is expressed in UTC time.</param>
    Public Shared Sub DirectorySetCreationTimeUtc(ByVal sPath As String, ByVal oDate As DateTime)

        ' Same If and Else layout as DirectorySetCreationTime, with oDate taken as UTC.
        Dim oException As Exception = Nothing
        Dim oImpersonation As ImpersonationClass = Nothing
        oImpersonation = New ImpersonationClass(sPath)
        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex As New Exception("No path specified")
                Try
                    LogError(ex, String.Empty)
                Catch

                End Try
                oException = ex
            Catch

            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch

                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

        Else

            Try
                ' oDate is read as UTC. Passing a local time here stores it shifted by the local
                ' offset.
                IO.Directory.SetCreationTimeUtc(sPath, oDate)
            Catch ex As Exception
                oException = ex
            End Try

            ' Disposal comes before the rethrow, so a failed set still closes the impersonation.
            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch

                End Try
                oImpersonation = Nothing
            End If

            If oException IsNot Nothing Then
                Throw oException
            End If

        End If

    End Sub

#End Region

End Class
