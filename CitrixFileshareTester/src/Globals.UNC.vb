Imports System.Text

Partial Public Class Globals

    Private Declare Ansi Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" (ByVal lpszLocalName As String, ByVal lpszRemoteName As String, ByRef cbRemoteName As Integer) As Integer

    ''' <summary>
    ''' Returns UNC paths unchanged. Otherwise it tries the cached drive prefix, then the alias
    ''' stored procedure, then the network mapping of the drive, and finally falls back to the
    ''' input. A non-UNC path shorter than three characters makes Substring throw.
    ''' </summary>
    Public Shared Function GetUNCPath(ByVal sFilePath As String) As String
        Dim nResult As Integer
        Dim sDrive As String
        Dim drives() As System.IO.DriveInfo
        Dim nDriveType As Integer

        drives = System.IO.DriveInfo.GetDrives()
        Dim i As Integer
        Dim sUNCPath As New StringBuilder()

        If sFilePath.StartsWith("\\") Then Return sFilePath


        Dim sRemoteName As String = Space(160)
        Dim sConvertedUNCPath As String = ""

        Dim oDTUNCs As DataTable

        Dim sSQL As String

        Dim sDriveRequested As String = sFilePath.Substring(0, 3)

        ' With "h:\" cached as "\\srv\share\", "H:\a\b.txt" becomes "\\srv\share\a\b.txt".
        If moUNCDrives.ContainsKey(sDriveRequested.ToLower()) Then Return moUNCDrives.Item(sDriveRequested.ToLower()) & sFilePath.Substring(3)

        Dim sActualUNCPath As String = String.Empty

        Try
            ' Single quotes are doubled for the SQL string literal.
            sSQL = "[dbo].[ky_NETGetUNCAliasPath] '" & (sFilePath.Replace("'", "''")) & "'"
            oDTUNCs = Nothing

            Try
                oDTUNCs = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
            Catch ex As Exception

            End Try
            If (oDTUNCs IsNot Nothing) Then
                If (oDTUNCs.Rows IsNot Nothing) Then
                    If (oDTUNCs.Rows.Count > 0) Then
                        sActualUNCPath = CType(oDTUNCs.Rows(0).Item("FILEPATH"), String)

                    End If
                End If
                oDTUNCs.Dispose()
            End If
            If (Not (String.IsNullOrEmpty(sActualUNCPath))) Then
                If sActualUNCPath.Length > 2 Then
                    If (sActualUNCPath.Substring(0, 2) = "\\") Then
                        ' The prefix is the alias minus the input's tail after the drive. Input
                        ' "H:\a\b.txt" (10 chars) with alias "\\srv\share\a\b.txt" (19) keeps the
                        ' first 19 - 10 + 3 = 12 chars, "\\srv\share\". This assumes the alias
                        ' ends with the same tail.
                        moUNCDrives.Add(sDriveRequested.ToLower(), sActualUNCPath.Substring(0, sActualUNCPath.Length - sFilePath.Length + 3))
                        sConvertedUNCPath = sActualUNCPath

                        Return sConvertedUNCPath
                    End If
                End If
            End If
        Catch
        End Try

        For Each oDriveInfo As System.IO.DriveInfo In drives
            If oDriveInfo.Name.ToLower() = sDriveRequested.ToLower() Then
                nDriveType = oDriveInfo.DriveType
                Exit For
            End If
        Next

        ' A drive missing from the list leaves 0, so the path is returned
        ' unchanged.
        If (nDriveType = System.IO.DriveType.Network) Then

            sDrive = sFilePath.Substring(0, 2)
            nResult = WNetGetConnection(sDrive, sRemoteName, sRemoteName.Length)
            If nResult = 0 Then
                'We had a UNC path!!!!
                sRemoteName = sRemoteName.Trim
                Dim c As Char
                Dim n As Integer
                For i = 0 To sRemoteName.Length - 1
                    c = sRemoteName(i)
                    n = Asc(c)
                    ' The API ends the name with a NUL, so copying stops there.
                    If n <= 0 Then Exit For
                    sUNCPath.Append(c)
                Next

                ' Cached with a trailing "\" because cache hits append from index 3. The return
                ' below appends from index 2, which keeps the leading "\".
                moUNCDrives.Add(sDriveRequested.ToLower(), sUNCPath.ToString() & "\")

                sUNCPath.Append(sFilePath.Substring(2))
                sConvertedUNCPath = sUNCPath.ToString()
                sUNCPath = Nothing

            Else
                'Return the file path anyhow
                Return sFilePath
            End If
        Else

            Return sFilePath

        End If
        Return sConvertedUNCPath
    End Function

    ''' <summary>
    ''' Converts the path to UNC, drops a trailing file name, then creates each missing folder
    ''' level. A last segment containing "." is treated as a file name. Returns False for an empty
    ''' path, one shorter than three characters, or any creation failure.
    ''' </summary>
    Public Shared Function CheckAndCreatePath(ByVal sPath As String) As Boolean
        If String.IsNullOrEmpty(sPath) Then Return False
        If sPath.Length < 3 Then Return False
        sPath = Globals.GetUNCPath(sPath)

        Dim nPos1 As Integer = sPath.LastIndexOf("\") ' The last Folder Delimiter
        Dim nPos2 As Integer = sPath.LastIndexOf(".") ' May be the start of a file extension
        Dim nNextStop As Integer
        Dim sTempPath As String

        ' Now check if we are dealing with a file path
        If nPos2 > -1 Then
            ' we have a period in the 'path' so we may have a file name
            If nPos2 > nPos1 Then
                ' we do seem to have a file name
                sPath = sPath.Substring(0, nPos1) & "\"
            ElseIf nPos1 < sPath.Length - 1 Then
                ' The period is in an earlier folder name, so the last folder needs its end slash.
                sPath &= "\"
            End If
        Else
            ' lets just ensure we have an end slash
            If nPos1 < sPath.Length - 1 Then
                ' The loop only stops at backslashes, so the last folder needs one after it.
                sPath &= "\"
            End If
        End If

        ' Right, now a path is UNC if it starts with \\
        ' So we need to find the 2nd \ as well
        nNextStop = sPath.IndexOf("\", 2)
        ' Searching from index 2 skips the leading "\\", and the next stop skips the share. So
        ' "\\srv\share\a\" first checks "\\srv\share", while for "C:\a\b\" the drive root is
        ' skipped and "C:\a" comes first.
        If nNextStop > -1 Then
            nNextStop += 1
            nNextStop = sPath.IndexOf("\", nNextStop)
        End If

        While nNextStop > -1
            ' Make sure that we can see the path
            sTempPath = sPath.Substring(0, nNextStop)
            Dim bFolderSeen As Boolean = False
            Try
                bFolderSeen = System.IO.Directory.Exists(sTempPath)
                If bFolderSeen = False Then
                    System.IO.Directory.CreateDirectory(sTempPath)
                End If
            Catch ex As Exception
                Return False
            End Try
            nNextStop += 1
            nNextStop = sPath.IndexOf("\", nNextStop)
        End While
        Return True
    End Function
    ''' <summary>
    ''' Deletes files, then subfolders recursively, ignoring failures on single items. The folder
    ''' itself is removed only when bDeleteFolderItself is True. A missing path returns quietly.
    ''' </summary>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)

        If Not (IO.Directory.Exists(sPath)) Then Exit Sub
        ' Delete all the Files
        Dim FilesList As IEnumerable(Of String) = IO.Directory.EnumerateFiles(sPath)
        ' The listing is copied before anything is deleted.
        Dim Files As New List(Of String)
        Dim nLoop As Integer = 0
        While (nLoop < FilesList.Count())
            Files.Add(FilesList(nLoop))
            nLoop += 1
        End While
        For nLoop = 0 To Files.Count - 1
            Try
                DeleteFileHard(Files(nLoop))
            Catch ex As Exception

            End Try
        Next

        ' Now the Directories
        Dim DirectoriesList As IEnumerable(Of String) = IO.Directory.EnumerateDirectories(sPath)
        Dim Directories As New List(Of String)
        Dim nDirIndex As Integer = 0
        While (nDirIndex < DirectoriesList.Count())
            Directories.Add(DirectoriesList(nDirIndex))
            nDirIndex += 1
        End While
        For nDirIndex = 0 To Directories.Count - 1
            Try
                ClearFolder(Directories(nDirIndex), True)
            Catch ex As Exception

            End Try
        Next
        Try
            If bDeleteFolderItself = True Then IO.Directory.Delete(sPath, True)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Returns a new folder under EvlavelTempFolderPath named by a hyphen-free GUID (32 hex
    ''' digits), or "" when it cannot be created. Subfolders of the Roaming equivalent are always
    ''' cleared. bClear also clears subfolders of the base, leaving its loose files.
    ''' </summary>
    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String
        Dim sBase As String = EvlavelTempFolderPath

        Dim sRoamingEquivalent As String = sBase
        Dim sLocal As String
        Dim oDirs() As String
        If (sRoamingEquivalent.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) > -1) Then
            ' Takes the matched text in its actual case so that the case-sensitive Replace finds
            ' it: "...\AppData\Local\Evlavel\Tester\Temp" becomes
            ' "...\AppData\Roaming\Evlavel\Tester\Temp".
            sLocal = sRoamingEquivalent.Substring(sRoamingEquivalent.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
            sRoamingEquivalent = sRoamingEquivalent.Replace(sLocal, "\Roaming\")
            If (System.IO.Directory.Exists(sRoamingEquivalent)) Then
                Try
                    oDirs = System.IO.Directory.GetDirectories(sRoamingEquivalent)
                    For Each sDir In oDirs
                        Try
                            ClearFolder(sDir, True)
                        Catch

                        End Try
                    Next
                Catch ex As Exception

                End Try
            End If
        End If


        If bClear = True Then
            Try
                oDirs = System.IO.Directory.GetDirectories(sBase)
                For Each sDir In oDirs
                    Try
                        ClearFolder(sDir, True)
                    Catch

                    End Try
                Next
            Catch ex As Exception

            End Try
        End If

        Dim sNewTemp As String = sBase & "\" & System.Guid.NewGuid.ToString().Replace("-", "")

        Try
            System.IO.Directory.CreateDirectory(sNewTemp)
        Catch ex As Exception
            Return ""
        End Try
        Return sNewTemp

    End Function

End Class
