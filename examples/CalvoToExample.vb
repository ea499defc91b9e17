Imports CalvoTo

''' <summary>
''' Logs in to the document-management server, lists its databases, searches workspaces by the text
''' given and by client and matter, and walks the first workspace's folders.
''' </summary>
Module CalvoToExample

    ''' <summary>
    ''' Run has to log in first and stop when that fails. Every later step only prints what the
    ''' server returns, and each step's error text is added to the end of its own output line.
    ''' </summary>
    Public Sub Run(ByVal sServer As String, ByVal sUser As String, ByVal sPassword As String, ByVal sSearchText As String)
        Dim oLogin As New cIM2Login
        oLogin.user_id = sUser
        oLogin.password = sPassword
        oLogin.Login(sServer)
        ' The login outcome is read from the shared cIM2Login.CurrentAuthentication, not from
        ' Login's result; Nothing there means no session, and the reason comes from the login
        ' object.
        Dim oAuthentication As cIM2Authentication = cIM2Login.CurrentAuthentication
        If oAuthentication Is Nothing Then
            Console.WriteLine("Login failed: " & oLogin.GetErrorText)
            Exit Sub
        End If
        Console.WriteLine("Logged in as " & oAuthentication.user.full_name & " <" & oAuthentication.user.email & ">, session ends in " & oAuthentication.GetTimeLeft)

        Dim oDatabases As cIM2Databases = cIM2Databases.GetDatabases
        Console.WriteLine("Databases: " & String.Join(", ", oDatabases.data.Select(Function(oDatabase) oDatabase.id & " (" & oDatabase.type & ")")) & oDatabases.GetErrorText)

        Dim oWorkspaces As cIM2WorkSpaces = cIM2WorkSpaces.GetWorkspaces(sSearchText, 10, 0)
        PrintWorkspaces("Workspaces with """ & sSearchText & """", oWorkspaces)
        ' The client search, the matter search and the folder walk all need a workspace, so an
        ' empty result ends the run here.
        If oWorkspaces.data.Count = 0 Then Exit Sub

        ' The first workspace found gives the client and matter to search by.
        Dim oWorkspace As cIM2WorkSpace = oWorkspaces.data(0)
        ' The search text is left empty so that only custom1 filters; the next search adds custom2
        ' as well, so it narrows the same client to one matter.
        PrintWorkspaces("Workspaces of client " & oWorkspace.custom1, cIM2WorkSpaces.GetWorkspaces("", oWorkspace.custom1, "", 10, 0))
        PrintWorkspaces("Workspace of matter " & oWorkspace.IManageMatterCode, cIM2WorkSpaces.GetWorkspaces("", oWorkspace.custom1, oWorkspace.custom2, 10, 0))

        Dim oFolders As cIM2Folders = cIM2Folders.GetFolders(oWorkspace)
        Console.WriteLine("Folders of " & oWorkspace.name & ": " & oFolders.total_count & oFolders.GetErrorText)
        ' Top-level folders start at depth 1, so they are indented two spaces below the folder
        ' count line.
        For Each oFolder As cIM2Folder In oFolders.data
            PrintFolder(oFolder, 1)
        Next
    End Sub

    Private Sub PrintWorkspaces(ByVal sTitle As String, ByVal oWorkspaces As cIM2WorkSpaces)
        Console.WriteLine(sTitle & ": " & oWorkspaces.data.Count & " of " & oWorkspaces.total_count & oWorkspaces.GetErrorText)
        For Each oWorkspace As cIM2WorkSpace In oWorkspaces.data
            Console.WriteLine("  " & oWorkspace.id & "  " & oWorkspace.IManageMatterCode & "  " & oWorkspace.name)
        Next
    End Sub

    ''' <summary>
    ''' Subfolders are fetched by the folder itself on first use of SubFolders.
    ''' </summary>
    Private Sub PrintFolder(ByVal oFolder As cIM2Folder, ByVal nDepth As Integer)
        ' The indent is two spaces per level, so depth 3 gives six spaces.
        Console.WriteLine(New String(" "c, nDepth * 2) & oFolder.QualifiedName)
        ' A folder whose SubFolders is Nothing ends this branch of the recursion; otherwise each
        ' subfolder is printed one level deeper.
        If oFolder.SubFolders Is Nothing Then Exit Sub
        For Each oSubFolder As cIM2Folder In oFolder.SubFolders
            PrintFolder(oSubFolder, nDepth + 1)
        Next
    End Sub

End Module
