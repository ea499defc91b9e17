' Stand-in for the file-share client library: the share, folder and file kept in a local folder
' (see KHFileShare.vb for where). Folder and file objects list the folder as it is when the
' property is read. CreateFolder of a name that exists returns that folder. UploadFile copies the
' file in under the name asked for, overwriting a file of that name (which keeps its id), and
' gives it the source's modification time; the title and folder description are not kept.
' KHDownload copies the file into a new folder under <temp>\KHFileShareDownloads. KHCreator is the
' logged-on user name (a local folder records no uploader). An id is never given again once its
' item has been deleted.
Imports System.IO

Friend Class LocalShare
    Implements iKHShare

    Private Const msROOT_ID As String = "/"

    Private msShareFolder As String = Nothing
    ' Ids to paths inside the share ("/a/b"); a deleted item keeps its id with an empty path.
    Private moIdToPath As New Dictionary(Of String, String)
    Private moPathToId As New Dictionary(Of String, String)

    Public Property ClientID As String Implements iKHShare.ClientID
    Public Property ClientSecret As String Implements iKHShare.ClientSecret
    Public Property SiteID As String Implements iKHShare.SiteID
    Public Property Hostname As String Implements iKHShare.Hostname
    Public Property Username As String Implements iKHShare.Username
    Public Property Password As String Implements iKHShare.Password
    Public Property ProxyType As KHFileShareInterfaces.ProxyTypes Implements iKHShare.ProxyType
    Public Property ProxyServer As String Implements iKHShare.ProxyServer
    Public Property ProxyPort As Integer Implements iKHShare.ProxyPort

    Public Function Login() As Boolean Implements iKHShare.Login
        If String.IsNullOrEmpty(Hostname) Then Return False
        Try
            Dim sBase As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If String.IsNullOrEmpty(sBase) Then sBase = Path.GetTempPath()
            msShareFolder = Path.Combine(sBase, "KHFileShare", SafeName(Hostname))
            Directory.CreateDirectory(msShareFolder)
            LoadIds()
            IdFor(msROOT_ID)
            Return True
        Catch
            msShareFolder = Nothing
            Return False
        End Try
    End Function

    Public ReadOnly Property SharingRootFolder As iKHShareFolder Implements iKHShare.SharingRootFolder
        Get
            Return GetFolder(msROOT_ID)
        End Get
    End Property

    Public Function GetFolder(ByVal sFolderId As String) As iKHShareFolder Implements iKHShare.GetFolder
        Dim sPath As String = PathFor(sFolderId)
        If sPath Is Nothing OrElse Not Directory.Exists(FullPath(sPath)) Then Return Nothing
        Return New LocalShareFolder(Me, sFolderId, sPath)
    End Function

    Public Function CreateFolder(ByVal sParentFolderId As String, ByVal sFolderName As String, ByVal sDescription As String) As iKHShareFolder Implements iKHShare.CreateFolder
        Dim sParent As String = PathFor(sParentFolderId)
        If sParent Is Nothing OrElse Not Directory.Exists(FullPath(sParent)) OrElse Not IsPlainName(sFolderName) Then Return Nothing
        Dim sPath As String = ChildPath(sParent, sFolderName)
        Directory.CreateDirectory(FullPath(sPath))
        Return New LocalShareFolder(Me, IdFor(sPath), sPath)
    End Function

    Public Function UploadFile(ByVal sFolderId As String, ByVal sFilePath As String, ByVal sFileName As String, ByVal sTitle As String) As List(Of iKHShareFile) Implements iKHShare.UploadFile
        Dim sFolder As String = PathFor(sFolderId)
        If sFolder Is Nothing OrElse Not Directory.Exists(FullPath(sFolder)) OrElse Not IsPlainName(sFileName) OrElse Not File.Exists(sFilePath) Then Return Nothing
        Dim sPath As String = ChildPath(sFolder, sFileName)
        File.Copy(sFilePath, FullPath(sPath), True)
        File.SetLastWriteTime(FullPath(sPath), File.GetLastWriteTime(sFilePath))
        Dim oFiles As New List(Of iKHShareFile)
        oFiles.Add(New LocalShareFile(Me, IdFor(sPath), sPath, sFolderId))
        Return oFiles
    End Function

#Region "Ids and paths"
    Friend Function FullPath(ByVal sPath As String) As String
        If msShareFolder Is Nothing Then Throw New InvalidOperationException("The share is not logged in.")
        Return Path.Combine(msShareFolder, sPath.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    Friend Shared Function ChildPath(ByVal sParent As String, ByVal sName As String) As String
        Return sParent.TrimEnd("/"c) & "/" & sName
    End Function

    Friend Shared Function IsPlainName(ByVal sName As String) As Boolean
        Return Not String.IsNullOrEmpty(sName) AndAlso sName <> "." AndAlso sName <> ".." _
            AndAlso sName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso sName.IndexOfAny({"/"c, "\"c}) < 0
    End Function

    ''' <summary>The id of the item at sPath, given on first sight.</summary>
    Friend Function IdFor(ByVal sPath As String) As String
        Dim sId As String = Nothing
        If moPathToId.TryGetValue(sPath, sId) Then Return sId
        sId = sPath
        Dim nCount As Integer = 1
        While moIdToPath.ContainsKey(sId)
            nCount += 1
            sId = sPath & "#" & nCount.ToString
        End While
        SetPath(sId, sPath)
        Return sId
    End Function

    ''' <summary>The path of the item with this id, or Nothing.</summary>
    Friend Function PathFor(ByVal sId As String) As String
        Dim sPath As String = Nothing
        If String.IsNullOrEmpty(sId) OrElse Not moIdToPath.TryGetValue(sId, sPath) OrElse sPath = String.Empty Then Return Nothing
        Return sPath
    End Function

    ''' <summary>Moves an id to a new path; an empty path marks the item deleted.</summary>
    Friend Sub SetPath(ByVal sId As String, ByVal sPath As String)
        Dim sOldPath As String = Nothing
        If moIdToPath.TryGetValue(sId, sOldPath) AndAlso sOldPath <> String.Empty Then moPathToId.Remove(sOldPath)
        moIdToPath.Item(sId) = sPath
        If sPath <> String.Empty Then moPathToId.Item(sPath) = sId
        SaveIds()
    End Sub

    Private Function IdsFile() As String
        Return msShareFolder.TrimEnd(Path.DirectorySeparatorChar) & ".ids"
    End Function

    Private Sub LoadIds()
        moIdToPath.Clear()
        moPathToId.Clear()
        If Not File.Exists(IdsFile()) Then Return
        For Each sLine As String In File.ReadAllLines(IdsFile())
            Dim oParts() As String = sLine.Split(ControlChars.Tab)
            If oParts.Length <> 2 Then Continue For
            moIdToPath.Item(oParts(0)) = oParts(1)
            If oParts(1) <> String.Empty Then moPathToId.Item(oParts(1)) = oParts(0)
        Next
    End Sub

    Private Sub SaveIds()
        File.WriteAllLines(IdsFile(), moIdToPath.Select(Function(oPair) oPair.Key & ControlChars.Tab & oPair.Value))
    End Sub

    Private Shared Function SafeName(ByVal sHostname As String) As String
        Dim sName As String = sHostname.Trim()
        Dim nScheme As Integer = sName.IndexOf("://")
        If nScheme >= 0 Then sName = sName.Substring(nScheme + 3)
        sName = sName.TrimEnd("/"c, "\"c)
        For Each cBad As Char In Path.GetInvalidFileNameChars().Concat({"/"c, "\"c, ":"c})
            sName = sName.Replace(cBad, "_"c)
        Next
        Return sName
    End Function
#End Region

End Class

Friend Class LocalShareFolder
    Implements iKHShareFolder

    Private ReadOnly moShare As LocalShare
    Private ReadOnly msId As String
    Private ReadOnly msPath As String

    Friend Sub New(ByVal oShare As LocalShare, ByVal sId As String, ByVal sPath As String)
        moShare = oShare
        msId = sId
        msPath = sPath
    End Sub

    Public ReadOnly Property KHFolderId As String Implements iKHShareFolder.KHFolderId
        Get
            Return msId
        End Get
    End Property

    Public ReadOnly Property KHFolderName As String Implements iKHShareFolder.KHFolderName
        Get
            Return Path.GetFileName(moShare.FullPath(msPath).TrimEnd(Path.DirectorySeparatorChar))
        End Get
    End Property

    Public ReadOnly Property KHChildFolders As List(Of iKHShareFolder) Implements iKHShareFolder.KHChildFolders
        Get
            Dim oFolders As New List(Of iKHShareFolder)
            For Each sDir As String In Directory.GetDirectories(moShare.FullPath(msPath)).OrderBy(Function(s) s)
                Dim sPath As String = LocalShare.ChildPath(msPath, Path.GetFileName(sDir))
                oFolders.Add(New LocalShareFolder(moShare, moShare.IdFor(sPath), sPath))
            Next
            Return oFolders
        End Get
    End Property

    Public ReadOnly Property KHFiles As List(Of iKHShareFile) Implements iKHShareFolder.KHFiles
        Get
            Dim oFiles As New List(Of iKHShareFile)
            For Each sFile As String In Directory.GetFiles(moShare.FullPath(msPath)).OrderBy(Function(s) s)
                Dim sPath As String = LocalShare.ChildPath(msPath, Path.GetFileName(sFile))
                oFiles.Add(New LocalShareFile(moShare, moShare.IdFor(sPath), sPath, msId))
            Next
            Return oFiles
        End Get
    End Property

End Class

Friend Class LocalShareFile
    Implements iKHShareFile

    Private ReadOnly moShare As LocalShare
    Private ReadOnly msId As String
    Private ReadOnly msParentId As String
    Private msPath As String
    Private msDownloadedTo As String = Nothing

    Friend Sub New(ByVal oShare As LocalShare, ByVal sId As String, ByVal sPath As String, ByVal sParentId As String)
        moShare = oShare
        msId = sId
        msPath = sPath
        msParentId = sParentId
    End Sub

    Public ReadOnly Property KHFileId As String Implements iKHShareFile.KHFileId
        Get
            Return msId
        End Get
    End Property

    Public ReadOnly Property KHFileName As String Implements iKHShareFile.KHFileName
        Get
            Return msPath.Substring(msPath.LastIndexOf("/"c) + 1)
        End Get
    End Property

    Public ReadOnly Property KHParentId As String Implements iKHShareFile.KHParentId
        Get
            Return msParentId
        End Get
    End Property

    Public ReadOnly Property KHCreator As String Implements iKHShareFile.KHCreator
        Get
            If String.IsNullOrEmpty(moShare.Username) Then Return Environment.UserName
            Return moShare.Username
        End Get
    End Property

    Public ReadOnly Property KHModificationDate As Date Implements iKHShareFile.KHModificationDate
        Get
            Return File.GetLastWriteTime(moShare.FullPath(msPath))
        End Get
    End Property

    Public ReadOnly Property KHDownloadedTo As String Implements iKHShareFile.KHDownloadedTo
        Get
            Return msDownloadedTo
        End Get
    End Property

    Public Function KHDownload() As Boolean Implements iKHShareFile.KHDownload
        Try
            Dim sFolder As String = Path.Combine(Path.GetTempPath(), "KHFileShareDownloads", Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(sFolder)
            Dim sTarget As String = Path.Combine(sFolder, KHFileName)
            File.Copy(moShare.FullPath(msPath), sTarget)
            msDownloadedTo = sTarget
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function KHRename(ByVal sNewName As String) As Boolean Implements iKHShareFile.KHRename
        If Not LocalShare.IsPlainName(sNewName) Then Return False
        Dim sNewPath As String = msPath.Substring(0, msPath.LastIndexOf("/"c) + 1) & sNewName
        If sNewPath = msPath Then Return True
        Try
            ' A name that differs only in case is the same file on Windows, so only a different
            ' file of the new name blocks the rename.
            If File.Exists(moShare.FullPath(sNewPath)) AndAlso Not String.Equals(sNewPath, msPath, StringComparison.OrdinalIgnoreCase) Then Return False
            File.Move(moShare.FullPath(msPath), moShare.FullPath(sNewPath))
            moShare.SetPath(msId, sNewPath)
            msPath = sNewPath
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function KHDelete() As Boolean Implements iKHShareFile.KHDelete
        Try
            File.Delete(moShare.FullPath(msPath))
            moShare.SetPath(msId, String.Empty)
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
