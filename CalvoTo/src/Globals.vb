' Handles disk cleanup and the per-session temporary folder, and also loads a shared WPF resource
' dictionary on first use. ClearFolder walks a folder depth-first. It removes files through
' DeleteFileHard and recurses into subfolders, and it logs each failure through Logging.Log
' instead of stopping. The first read of SessionTempFolder calls CreateATempFolder, which gets the
' temp root from EvlavelTempFolderPath, wipes earlier session folders under that root and under
' its Roaming counterpart, and then creates a timestamp-named folder. The root path, the session
' folder and the resource dictionary are each worked out once and kept in shared fields.
Imports System.Web.Script.Serialization
Imports System.Windows

Friend Class Globals
    Private Shared moResourceImages As ResourceDictionary = Nothing

    ''' <summary>
    ''' Empties sPath as far as it can; a missing sPath does nothing. A file or subfolder that
    ''' cannot be removed, for example one in use, is logged and skipped. With bDeleteFolderItself
    ''' False the folder itself is kept, but subfolders are always passed True, so each is removed
    ''' entirely when nothing in it is locked.
    ''' </summary>
    Public Shared Sub ClearFolder(ByVal sPath As String, bDeleteFolderItself As Boolean)
        If (IO.Directory.Exists(sPath) = False) Then
            Exit Sub
        End If


        'can't delete files that are in use, so just ignore exceptions thrown by file deletion
        Dim oFiles As New List(Of String)
        Dim i As Integer

        ' The names are copied into a list before anything is deleted, so the delete loop works on
        ' a fixed snapshot rather than a lazy enumeration over a folder that is changing.
        Dim oFilesEnumeration = IO.Directory.EnumerateFiles(sPath)
        i = 0
        While (i < oFilesEnumeration.Count())
            oFiles.Add(oFilesEnumeration(i))
            i += 1
        End While

        i = 0
        While i < oFiles.Count
            Try
                Globals.DeleteFileHard(oFiles(i))
            Catch ex As Exception
                Try
                    ' The procedure label is the declaring type name joined to the method name.
                    ' The inner Try keeps a logging failure from stopping the cleanup.
                    Logging.Log(New StackFrame().GetMethod().DeclaringType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to delete file: " & oFiles(i), ex.Message)
                Catch
                End Try
            End Try
            'increment
            i = i + 1
        End While




        Dim oDirs As New List(Of String)
        Dim oDirsEnumeration = IO.Directory.EnumerateDirectories(sPath)
        i = 0
        While i < oDirsEnumeration.Count
            oDirs.Add(oDirsEnumeration(i))
            i += 1
        End While
        i = 0
        While (i < oDirs.Count)
            Try
                ' Recursion clears the subfolder's own contents first, which lets its final
                ' Directory.Delete succeed when nothing is locked.
                Globals.ClearFolder(oDirs(i), True)
            Catch ex As Exception
                Try
                    Logging.Log(New StackFrame().GetMethod().DeclaringType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to Clear Folder " & oDirs(i), ex.Message)
                Catch
                End Try
            End Try
            i = i + 1
        End While

        Try
            If bDeleteFolderItself Then
                ' The recursive delete also removes anything the steps above left behind. If a
                ' locked file remains, this throws and the failure is only logged.
                System.IO.Directory.Delete(sPath, True)
            End If
        Catch ex As Exception
            Try
                Logging.Log(New StackFrame().GetMethod().DeclaringType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to Delete Folder " & sPath, ex.Message)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one file after resetting its attributes, because a read-only attribute would make
    ''' File.Delete fail. A blank name is logged and a missing file is ignored, and both return
    ''' without error. Errors from File.Delete itself are not caught here and reach the caller;
    ''' ClearFolder catches and logs them.
    ''' </summary>
    Public Shared Sub DeleteFileHard(ByVal sFile As String)
        If (String.IsNullOrEmpty(sFile)) Then
            Logging.Log(New StackFrame().GetMethod().DeclaringType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Passed in blank file name", "Cannot delete file")
            Exit Sub
        End If
        Dim bExists As Boolean = False
        Try
            bExists = IO.File.Exists(sFile)
        Catch ex As Exception
            Try
                Logging.Log(New StackFrame().GetMethod().DeclaringType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Try check file existence: " & sFile, ex.Message)
            Catch
            End Try
        End Try
        ' If the existence check threw, bExists stays False and the file is treated as absent.
        If bExists = False Then
            Exit Sub
        Else
            'probably don't need the below
            Try
                IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
            Catch ex As Exception
                Try
                    Logging.Log(New StackFrame().GetMethod().DeclaringType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Try set file attributes to normal for: " & sFile, ex.Message)
                Catch
                End Try
            End Try

            IO.File.Delete(sFile)
        End If
    End Sub

    ''' <summary>
    ''' Built on first read from SharedResources.xaml through a pack URI into the referenced
    ''' assembly, then kept in moResourceImages and returned on every later read.
    ''' </summary>
    Public Shared ReadOnly Property ResourceImages() As ResourceDictionary
        Get
            If moResourceImages Is Nothing = False Then
                Return moResourceImages
            End If
            moResourceImages = New ResourceDictionary
            moResourceImages.Source = New Uri("pack://application:,,,/IManageRESTCode;component/SharedResources.xaml", UriKind.RelativeOrAbsolute)
            Return moResourceImages
        End Get
    End Property

    Private Shared msSessionTempFolder As String = String.Empty
    ''' <summary>
    ''' The first read calls CreateATempFolder("", 0), which clears every earlier session folder
    ''' before creating a new one. If creation fails, the result is an empty string, which is not
    ''' kept, so the next read tries again.
    ''' </summary>
    Public Shared ReadOnly Property SessionTempFolder
        Get
            If String.IsNullOrEmpty(msSessionTempFolder) = False Then
                Return msSessionTempFolder
            End If
            msSessionTempFolder = CreateATempFolder("", 0)
            Return msSessionTempFolder
        End Get
    End Property

    Private Shared msEvlavelTempFolderPath As String = String.Empty
    ''' <summary>
    ''' Builds three nested folders under LocalApplicationData, ending in Temp, and creates each
    ''' missing level. A level is appended only when its parent exists, so if creating the Evlavel
    ''' level fails, the result stops at that missing Evlavel path. The result is cached even when
    ''' its last folder does not exist.
    ''' </summary>
    Private Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get
            If String.IsNullOrEmpty(msEvlavelTempFolderPath) = False Then
                Return msEvlavelTempFolderPath
            End If

            Try
                Dim sBase As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                If IO.Directory.Exists(sBase) Then
                    sBase = sBase & "\Evlavel"
                    If IO.Directory.Exists(sBase) Then
                    Else
                        Try
                            IO.Directory.CreateDirectory(sBase)
                        Catch
                        End Try
                    End If
                End If
                If IO.Directory.Exists(sBase) Then
                    sBase = sBase & "\IManageRESTCode"
                    If IO.Directory.Exists(sBase) Then
                    Else
                        Try
                            IO.Directory.CreateDirectory(sBase)
                        Catch
                        End Try
                    End If
                End If
                If IO.Directory.Exists(sBase) Then
                    sBase = sBase & "\Temp"
                    If IO.Directory.Exists(sBase) Then
                    Else
                        Try
                            IO.Directory.CreateDirectory(sBase)
                        Catch
                        End Try
                    End If
                End If
                ' An exception above, such as one from GetFolderPath, skips this line and falls
                ' back to the system temp path in the Catch. Either way the value is cached.
                msEvlavelTempFolderPath = sBase
            Catch ex As Exception
                'something has gone wrong, so don't overuse CPU when this dumb function gets hit a loooot
                msEvlavelTempFolderPath = IO.Path.GetTempPath()
            End Try

            Return msEvlavelTempFolderPath
        End Get
    End Property

    ''' <summary>
    ''' Returns the full path of a folder named sTempFolderRoot, or named by the current timestamp
    ''' when that is empty, under the temp root. It returns an empty string when the folder cannot
    ''' be confirmed to exist. Before creating it, the function clears the session folders in the
    ''' Roaming counterpart of the root. Only for the ("", 0) call does it also clear every session
    ''' folder under the root itself.
    ''' </summary>
    Private Shared Function CreateATempFolder(ByVal sTempFolderRoot As String, ByVal nItemNo As Integer) As String

        If String.IsNullOrEmpty(EvlavelTempFolderPath) = False Then
            ' Runs only when the root path contains \Local\ in any casing.
            If EvlavelTempFolderPath.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                'clean them up if Roaming version exists
                Dim sRoamingDir As String = EvlavelTempFolderPath
                ' Replace is case-sensitive, so the matched text is taken from the path in its own
                ' casing. For example, ...\AppData\Local\Evlavel\IManageRESTCode\Temp becomes
                ' ...\AppData\Roaming\Evlavel\IManageRESTCode\Temp.
                Dim sLocalPart As String = sRoamingDir.Substring(sRoamingDir.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
                sRoamingDir = sRoamingDir.Replace(sLocalPart, "\Roaming\")
                'find all the sessions for the user in roaming folder and then delete it
                Try
                    Dim aSessionFolders As String() = Nothing
                    Try
                        ' A Roaming folder that does not exist makes GetDirectories throw;
                        ' aSessionFolders then stays Nothing and the loop is skipped.
                        aSessionFolders = IO.Directory.GetDirectories(sRoamingDir)
                    Catch
                        'not sure if folder not existing causes error, so eat errors here
                    End Try
                    If aSessionFolders Is Nothing = False Then
                        For Each sSessionFolder As String In aSessionFolders
                            Try
                                If IO.Directory.Exists(sSessionFolder) Then
                                    Try
                                        Globals.ClearFolder(sSessionFolder, True)
                                    Catch
                                    End Try
                                End If
                            Catch
                            End Try
                        Next
                    End If
                Catch ex As Exception
                End Try

            End If
        End If

        ' Only the session-level call, an empty root with item number 0, wipes earlier sessions;
        ' any other call leaves existing folders in place.
        If String.IsNullOrEmpty(sTempFolderRoot) And nItemNo = 0 Then
            'clear all DM session temp folder
            Try
                Dim aSessionFolders As String() = Nothing
                Try
                    aSessionFolders = IO.Directory.GetDirectories(EvlavelTempFolderPath)
                Catch
                    'not sure if folder not existing causes error, so eat errors here
                End Try
                If aSessionFolders Is Nothing = False Then
                    For Each sSessionFolder As String In aSessionFolders
                        Try
                            If IO.Directory.Exists(sSessionFolder) Then
                                Try
                                    Globals.ClearFolder(sSessionFolder, True)
                                Catch
                                End Try
                            End If
                        Catch
                        End Try
                    Next
                End If
            Catch ex As Exception
            End Try
        End If

        If sTempFolderRoot = "" Then
            ' The 14-digit name runs from year down to second, so two calls in the same second
            ' with an empty root get the same folder.
            sTempFolderRoot = Format(Now, "yyyyMMddHHmmss")
        End If
        'a value in this folder means that a previous attempt at indexing didn't clean up after itself (possibly due to crash)
        'delete any existing folder, then recreate it
        Dim sFolder As String = EvlavelTempFolderPath & "\" & sTempFolderRoot
        Try
            ' CreateDirectory does not fail when the folder already exists, so a folder with the
            ' same name is reused with whatever it still holds.
            IO.Directory.CreateDirectory(sFolder)
        Catch ex As Exception
        End Try
        Try
            ' A failed creation is detected here rather than from the exception, and is reported
            ' to the caller as an empty string.
            If IO.Directory.Exists(sFolder) = False Then
                sFolder = ""
            End If
        Catch ex As Exception
            sFolder = ""
        End Try
        Return sFolder

    End Function
End Class
