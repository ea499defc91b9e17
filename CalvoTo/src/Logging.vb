''' <summary>
''' Writes a plain-text log for the process. The shared field initializer runs GetLogFile once, on
''' first use of the class. GetLogFile makes sure the log folder under LocalApplicationData exists,
''' names a new timestamped .log file, and deletes every file already in that folder, so only the
''' current run's log is kept. Log then appends entries to that file.
''' </summary>
Friend Class Logging
    Private Shared sLogFile As String = GetLogFile()

    Private Shared Function GetLogFile() As String
        Dim sLocalAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        Dim sApplication As String = "CIAddin"

        Dim sPath As String = IO.Path.Combine(sLocalAppData, sApplication)

        If IO.Directory.Exists(sPath) = False Then
            IO.Directory.CreateDirectory(sPath)
        End If

        Dim oFiles As New List(Of String)
        Dim i As Integer
        Dim oFilesEnumeration = IO.Directory.EnumerateFiles(sPath)
        i = 0
        While (i < oFilesEnumeration.Count())
            oFiles.Add(oFilesEnumeration(i))
            i += 1
        End While

        Dim sFile As String = DateTime.Now.ToString("yyyyMMddHHmmss") & ".log"

        GetLogFile = IO.Path.Combine(sPath, sFile)
        ' Set before the deletes, so Log can record a file that cannot be deleted.
        sLogFile = GetLogFile

        i = 0
        While (i < oFiles.Count)
            Try
                Globals.DeleteFileHard(oFiles(i))
            Catch ex As Exception
                Try
                    Log(New StackFrame().GetMethod().DeclaringType.ToString() & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Try to Delete File " & oFiles(i), ex.Message)
                Catch
                End Try
            End Try
            i = i + 1
        End While

    End Function

    ''' <summary>
    ''' Appends four lines: a header with the timestamp to the ten-millionth of a second and the
    ''' procedure, then the action, the data, and vbCrLf, which adds a blank separator.
    ''' AppendAllLines creates the file on the first write.
    ''' </summary>
    Public Shared Sub Log(ByVal sProcedure As String, ByVal sCurrentAction As String, ByVal sData As String)
        Dim sHeader As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fffffff") & " - " & sProcedure
        IO.File.AppendAllLines(sLogFile, New String() {sHeader, sCurrentAction, sData, vbCrLf})
    End Sub
End Class
