' Stand-in for the file-share client library (namespace KHFileShare) that part 006
' uses. It talks to no service: a share is a local folder
'     <LocalApplicationData>\KHFileShare\<host name>
' named by the share's Hostname (the first argument of GetDisconnectedFileShare, or what the
' caller sets afterwards), with "https://" and characters not allowed in a file name replaced.
' Folders are directories and files are files. Ids are the path inside the share folder, written
' with "/" (the share itself is "/"); each item keeps the id it got first, through renames, in the
' list <host name>.ids beside the share folder. Login accepts any credentials; the proxy settings
' are kept and not used. See LocalShare.vb for the folder and file behaviour.

''' <summary>
''' Holds the shares of the process, keyed by share name.
''' </summary>
Public NotInheritable Class FileShareHandler

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property FileShares As New Dictionary(Of String, FileShare)

    ''' <summary>
    ''' Makes a share that is not logged in yet and registers it in FileShares under sFileShareName,
    ''' replacing any share of that name. Call Login on its FileShareConnection before use.
    ''' </summary>
    Public Shared Function GetDisconnectedFileShare(ByVal sHostname As String, ByVal sDomain As String, ByVal sFileShareName As String,
                                                    ByVal sServerType As String, ByVal nServerTypeID As Integer, ByVal sSiteID As String,
                                                    ByVal sClientID As String, ByVal sClientSecret As String) As FileShare
        If String.IsNullOrEmpty(sFileShareName) Then Throw New ArgumentException("A share name is required.", "sFileShareName")

        Dim oConnection As New LocalShare
        oConnection.Hostname = sHostname
        oConnection.SiteID = sSiteID
        oConnection.ClientID = sClientID
        oConnection.ClientSecret = sClientSecret

        Dim oShare As New FileShare
        oShare.FileShareName = sFileShareName
        oShare.FileShareConnection = oConnection
        FileShares.Item(sFileShareName) = oShare
        Return oShare
    End Function

End Class

''' <summary>
''' A named share and its connection.
''' </summary>
Public Class FileShare
    Public Property FileShareName As String
    Public Property FileShareConnection As iKHShare
End Class

Public NotInheritable Class KHFileShareInterfaces

    Private Sub New()
    End Sub

    Public Enum ProxyTypes
        Disabled = 0
        Automatic = 1
        Manual = 2
    End Enum

End Class

''' <summary>
''' A connection to one share.
''' </summary>
Public Interface iKHShare
    Property ClientID As String
    Property ClientSecret As String
    Property SiteID As String
    Property Hostname As String
    Property Username As String
    Property Password As String
    Property ProxyType As KHFileShareInterfaces.ProxyTypes
    Property ProxyServer As String
    Property ProxyPort As Integer

    ''' <summary>True when the share can be used.</summary>
    Function Login() As Boolean
    ReadOnly Property SharingRootFolder As iKHShareFolder
    ''' <summary>The folder with this id, or Nothing.</summary>
    Function GetFolder(ByVal sFolderId As String) As iKHShareFolder
    ''' <summary>The new (or already existing) folder of this name, or Nothing.</summary>
    Function CreateFolder(ByVal sParentFolderId As String, ByVal sFolderName As String, ByVal sDescription As String) As iKHShareFolder
    ''' <summary>Stores sFilePath in the folder as sFileName; returns the stored file, or Nothing.</summary>
    Function UploadFile(ByVal sFolderId As String, ByVal sFilePath As String, ByVal sFileName As String, ByVal sTitle As String) As List(Of iKHShareFile)
End Interface

Public Interface iKHShareFolder
    ReadOnly Property KHFolderId As String
    ReadOnly Property KHFolderName As String
    ReadOnly Property KHChildFolders As List(Of iKHShareFolder)
    ReadOnly Property KHFiles As List(Of iKHShareFile)
End Interface

Public Interface iKHShareFile
    ReadOnly Property KHFileId As String
    ReadOnly Property KHFileName As String
    ReadOnly Property KHParentId As String
    ReadOnly Property KHCreator As String
    ReadOnly Property KHModificationDate As Date
    ''' <summary>Where the last KHDownload put the file; Nothing before that.</summary>
    ReadOnly Property KHDownloadedTo As String
    Function KHDownload() As Boolean
    Function KHRename(ByVal sNewName As String) As Boolean
    Function KHDelete() As Boolean
End Interface
