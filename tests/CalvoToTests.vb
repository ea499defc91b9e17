Imports System.Net
Imports System.Threading
Imports CalvoTo

''' <summary>
''' CalvoTo's jobs against the stand-in server, run in-process on a free loopback port with content
''' laid out in a temp folder. CalvoTo keeps one session per process, so each test logs in first.
''' </summary>
Public Class CalvoToTests
    Implements IDisposable

    ''' <summary>
    ''' A random folder name is taken once per test class instance, so each test lays out its
    ''' content and uploads in a folder of its own, and Dispose deletes it.
    ''' </summary>
    Private msFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Set by StartServer and stopped by Dispose, so every test must call StartServer before
    ''' Dispose runs.
    ''' </summary>
    Private moServer As CalvoToServer.Server

    ''' <summary>
    ''' Lays out the content, starts the stand-in on a free loopback port and returns its URL.
    ''' </summary>
    Private Function StartServer(ByVal nMaxAge As Integer) As String
        Directory.CreateDirectory(msFolder)
        ' Single quotes are written for readability and turned into double quotes before saving,
        ' so no content value may contain an apostrophe. Two workspaces share client 1234, two
        ' share matter 0001, and only W1 has folders, which the search tests below depend on.
        File.WriteAllText(Path.Combine(msFolder, "content.json"), ("{'max_age':" & nMaxAge & ",
            'users':[{'user_id':'jsmith','password':'secret','full_name':'John Smith','email':'js@example.com'}],
            'databases':[{'id':'ACTIVE','type':'database'},{'id':'ARCHIVE','type':'database'}],
            'workspaces':[
              {'id':'W1','name':'Smith v Jones','custom1':'1234','custom2':'0001','folders':[
                {'id':'F1','name':'Letters','folders':[{'id':'F11','name':'Sent'},{'id':'F12','name':'Received'}]},
                {'id':'F2','name':'Pleadings'}]},
              {'id':'W2','name':'Smith Estate','custom1':'1234','custom2':'0002'},
              {'id':'W3','name':'Brown Lease','custom1':'5678','custom2':'0001'}]}").Replace("'", """"))
        ' Listening on port 0 lets the system pick a free loopback port. The port is read and the
        ' listener stopped so that the server can bind the same number.
        Dim oPort As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oPort.Start()
        Dim nPort As Integer = CType(oPort.LocalEndpoint, IPEndPoint).Port
        oPort.Stop()
        ' The server is given the port and the folder holding content.json, and uploads land under
        ' that folder too.
        moServer = New CalvoToServer.Server(nPort, msFolder)
        moServer.Start()
        Return "http://127.0.0.1:" & nPort
    End Function

    ''' <summary>
    ''' The user id is fixed and only the password varies. The login object is returned so that
    ''' callers can read its GetErrorText.
    ''' </summary>
    Private Shared Function Login(ByVal sServer As String, ByVal sPassword As String) As cIM2Login
        Dim oLogin As New cIM2Login With {.user_id = "jsmith", .password = sPassword}
        oLogin.Login(sServer)
        Return oLogin
    End Function

    ''' <summary>
    ''' Workspace ids are joined with spaces, so one string comparison checks both which workspaces
    ''' came back and their order.
    ''' </summary>
    Private Shared Function Ids(ByVal oWorkspaces As cIM2WorkSpaces) As String
        Return String.Join(" ", oWorkspaces.data.Select(Function(oWorkspace) oWorkspace.id))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        moServer.Stop()
        Directory.Delete(msFolder, True)
    End Sub

    <Fact>
    Public Sub LoginIsRenewedAfterMaxAgeAndAWrongPasswordLeavesNoSession()
        ' With a max age of 1 second, the session is stale after the 1.5-second sleep below.
        Dim sServer As String = StartServer(1)
        Login(sServer, "secret")
        ' The first session is kept so that its token can be compared with the one after renewal.
        Dim oSession As cIM2Authentication = cIM2Login.CurrentAuthentication
        Assert.Equal("John Smith", oSession.user.full_name)
        Thread.Sleep(1500)
        ' Reading CurrentAuthentication after the max age is expected to log in again, which
        ' yields a different token.
        Assert.NotEqual(oSession.XAuthToken, cIM2Login.CurrentAuthentication.XAuthToken)
        Assert.Equal("", cIM2Databases.GetDatabases().GetErrorText)

        ' A failed login keeps the session it had, so that one is let run out first.
        Thread.Sleep(1500)
        ' The second sleep lets the renewed session expire first, so that the null check below is
        ' about the failed login.
        Assert.Contains("(401) Unauthorized", Login(sServer, "wrong").GetErrorText)
        Assert.Null(cIM2Login.CurrentAuthentication)
    End Sub

    <Fact>
    Public Sub DatabasesAreListed()
        ' A 60-second max age keeps the session from being renewed during the test.
        Login(StartServer(60), "secret")
        Dim oDatabases As cIM2Databases = cIM2Databases.GetDatabases
        Assert.Equal("ACTIVE ARCHIVE", String.Join(" ", oDatabases.data.Select(Function(oDatabase) oDatabase.id)))
        Assert.Equal("", oDatabases.GetErrorText)
    End Sub

    <Fact>
    Public Sub WorkspacesAreSearchedByTextClientAndMatterAndPaged()
        Login(StartServer(60), "secret")
        ' The search text is expected to match the names of W1 and W2 only, ignoring case.
        Assert.Equal("W1 W2", Ids(cIM2WorkSpaces.GetWorkspaces("smith", 10, 0)))
        ' Client 1234 is matched against custom1, giving W1 and W2. In the next call, matter 0001
        ' is matched against custom2, giving W1 and W3.
        Assert.Equal("W1 W2", Ids(cIM2WorkSpaces.GetWorkspaces("", "1234", "", 10, 0)))
        Assert.Equal("W1 W3", Ids(cIM2WorkSpaces.GetWorkspaces("", "", "0001", 10, 0)))
        ' A limit of 2 with an offset of 2 skips W1 and W2 and leaves only W3, while total_count
        ' still counts all 3 matches.
        Dim oPage As cIM2WorkSpaces = cIM2WorkSpaces.GetWorkspaces("", 2, 2)
        Assert.Equal("W3", Ids(oPage))
        Assert.Equal(3, oPage.total_count)
        Assert.False(oPage.CanSort)
    End Sub

    <Fact>
    Public Sub FoldersAndSubfoldersOfAWorkspaceAreListed()
        Login(StartServer(60), "secret")
        ' Only W1's name contains the text, so data(0) is W1 and the folders listed are its
        ' top-level ones.
        Dim oFolders As cIM2Folders = cIM2Folders.GetFolders(cIM2WorkSpaces.GetWorkspaces("jones", 10, 0).data(0))
        Assert.Equal("Letters Pleadings", String.Join(" ", oFolders.data.Select(Function(oFolder) oFolder.name)))
        Assert.True(oFolders.CanSort)
        ' QualifiedName is expected to be the parent folder's name, a backslash, then the
        ' subfolder's name.
        Assert.Equal("Letters\Sent Letters\Received", String.Join(" ", oFolders.data(0).SubFolders.Select(Function(oFolder) oFolder.QualifiedName)))
        ' A folder with no subfolders is expected to give Nothing, not an empty list.
        Assert.Null(oFolders.data(1).SubFolders)
    End Sub

    <Fact>
    Public Sub ADocumentIsUploadedToAFolder()
        Login(StartServer(60), "secret")
        ' data(0) is folder F1, so the upload is expected under documents\F1.
        Dim oFolder As cIM2Folder = cIM2Folders.GetFolders(cIM2WorkSpaces.GetWorkspaces("jones", 10, 0).data(0)).data(0)
        Dim sDocument As String = Path.Combine(msFolder, "Letter.pdf")
        File.WriteAllBytes(sDocument, New Byte() {37, 80, 68, 70, 0, 200, 13, 10, 45, 45})
        ' The document that the server returns has WPF-typed members and cannot load under Mono,
        ' so the file that the server stored is what is checked.
        cIM2Documents.UploadDocument(oFolder, sDocument)
        ' The stored copy is compared byte for byte with the file written above.
        Assert.Equal(File.ReadAllBytes(sDocument), File.ReadAllBytes(Path.Combine(msFolder, "documents", "F1", "Letter.pdf")))
    End Sub

    <Fact>
    Public Sub AnUploadRefusedInPlainTextReportsTheServersReason()
        Login(StartServer(60), "secret")
        Dim sDocument As String = Path.Combine(msFolder, "Letter.pdf")
        File.WriteAllText(sDocument, "letter")
        ' F9 is not in the content, so the server refuses the upload, and its reason is expected
        ' after the fixed prefix.
        Assert.Equal("Error performing request: No folder F9", cIM2Documents.UploadDocument(New cIM2Folder With {.id = "F9"}, sDocument).GetErrorText)
    End Sub

End Class
