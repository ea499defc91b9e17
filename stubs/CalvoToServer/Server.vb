' Stand-in for the document-management server's REST API, used by the tests and the CalvoTo
' example. It listens on 127.0.0.1 only and answers every call from content.json in the content
' folder: max_age (seconds a session lasts), users (user_id, password, full_name, email),
' databases (id, type) and workspaces (id, name, custom1 = client, custom2 = matter, folders).
' Each folder has id and name and may hold folders of its own. Other keys of a workspace or
' folder are passed through as they are. A document uploaded to a folder is stored as
' documents/<folder id>/<file name> in the content folder.

Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Web.Script.Serialization

Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: CalvoToServer.exe PORT CONTENTFOLDER")
            Return 1
        End If
        Dim oServer As New Server(CInt(args(0)), args(1))
        oServer.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module

Public Class Server

    Private moListener As New HttpListener
    Private moSerializer As New JavaScriptSerializer
    Private moContent As Dictionary(Of String, Object)
    ''' <summary>
    ''' Workspaces and folders by id. Each folder is given its parent_id here.
    ''' </summary>
    Private moItems As New Dictionary(Of String, Dictionary(Of String, Object))
    Private moTokens As New Dictionary(Of String, Date)
    Private msContentFolder As String

    Public Sub New(ByVal nPort As Integer, ByVal sContentFolder As String)
        msContentFolder = sContentFolder
        moContent = moSerializer.DeserializeObject(File.ReadAllText(Path.Combine(sContentFolder, "content.json")))
        For Each oWorkspace As Dictionary(Of String, Object) In moContent("workspaces")
            AddItem(oWorkspace)
        Next
        moListener.Prefixes.Add("http://127.0.0.1:" & nPort & "/")
    End Sub

    Private Sub AddItem(ByVal oItem As Dictionary(Of String, Object))
        moItems(oItem("id")) = oItem
        For Each oFolder As Dictionary(Of String, Object) In Children(oItem)
            oFolder("parent_id") = oItem("id")
            AddItem(oFolder)
        Next
    End Sub

    Public Sub Start()
        moListener.Start()
        Dim oThread As New Thread(AddressOf Listen)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        moListener.Close()
    End Sub

    Private Sub Listen()
        Dim oContext As HttpListenerContext
        While True
            Try
                oContext = moListener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Try
                Answer(oContext)
            Catch ex As Exception
                oContext.Response.StatusCode = 500
            End Try
            oContext.Response.Close()
        End While
    End Sub

    Private Sub Answer(ByVal oContext As HttpListenerContext)
        Dim oRequest As HttpListenerRequest = oContext.Request
        Dim sCall As String = oRequest.HttpMethod & " " & oRequest.Url.AbsolutePath
        ' For example "GET /api/v1/folders/ACTIVE!11/subfolders" gives "GET ", "api", "v1",
        ' "folders", "ACTIVE!11", "subfolders".
        Dim aPath() As String = sCall.Split("/"c)
        Dim sToken As String = oRequest.Headers("X-Auth-Token") & ""
        Dim oResult As Object = Nothing

        If sCall = "PUT /api/v1/session/network-login" Then
            oResult = Login(moSerializer.DeserializeObject(New StreamReader(oRequest.InputStream).ReadToEnd))
            If oResult Is Nothing Then
                oContext.Response.StatusCode = 401
                Exit Sub
            End If
        ElseIf Not moTokens.ContainsKey(sToken) OrElse moTokens(sToken) < Date.Now Then
            oContext.Response.StatusCode = 401
            Exit Sub
        ElseIf sCall = "GET /api/v1/databases" Then
            oResult = New Dictionary(Of String, Object) From {{"data", moContent("databases")}}
        ElseIf sCall = "GET /api/v1/workspaces/search" Then
            oResult = Page(CType(moContent("workspaces"), Object()).Where(Function(oWorkspace) Found(oWorkspace, oRequest.QueryString)), oRequest.QueryString)
        ElseIf sCall.StartsWith("GET /api/v1/") AndAlso aPath.Length = 6 AndAlso
               ((aPath(3) = "workspaces" AndAlso aPath(5) = "children") OrElse (aPath(3) = "folders" AndAlso aPath(5) = "subfolders")) Then
            Dim sId As String = Uri.UnescapeDataString(aPath(4))
            ' Only folders have a parent_id, so a workspace id is not taken as a folder's, nor the
            ' other way round.
            If moItems.ContainsKey(sId) AndAlso moItems(sId).ContainsKey("parent_id") = (aPath(3) = "folders") Then
                oResult = Page(Children(moItems(sId)), oRequest.QueryString)
            End If
        ElseIf sCall.StartsWith("POST /api/v1/folders/") AndAlso aPath.Length = 6 AndAlso aPath(5) = "documents" Then
            Dim sId As String = Uri.UnescapeDataString(aPath(4))
            If Not (moItems.ContainsKey(sId) AndAlso moItems(sId).ContainsKey("parent_id")) Then
                Refuse(oContext, 404, "No folder " & sId)
                Exit Sub
            End If
            oResult = Upload(sId, oRequest)
            If oResult Is Nothing Then
                Refuse(oContext, 400, "The body has no profile part and file part")
                Exit Sub
            End If
        End If

        If oResult Is Nothing Then
            oContext.Response.StatusCode = 404
            Exit Sub
        End If
        Dim aBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(moSerializer.Serialize(oResult))
        oContext.Response.ContentType = "application/json"
        oContext.Response.ContentLength64 = aBytes.Length
        oContext.Response.OutputStream.Write(aBytes, 0, aBytes.Length)
    End Sub

    ''' <summary>
    ''' Returns the session for a known user_id (any case) with its password, or Nothing.
    ''' </summary>
    Private Function Login(ByVal oBody As Dictionary(Of String, Object)) As Object
        For Each oUser As Dictionary(Of String, Object) In moContent("users")
            If String.Equals(oUser("user_id"), oBody("user_id"), StringComparison.OrdinalIgnoreCase) AndAlso oUser("password") = oBody("password") Then
                Dim sToken As String = Guid.NewGuid.ToString("N")
                moTokens(sToken) = Date.Now.AddSeconds(moContent("max_age"))
                Return New Dictionary(Of String, Object) From {
                    {"X-Auth-Token", sToken},
                    {"max_age", moContent("max_age")},
                    {"user", New Dictionary(Of String, Object) From {{"user_id", oUser("user_id")}, {"full_name", oUser("full_name")}, {"email", oUser("email")}}}}
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Refuses an upload with a plain-text reason, not JSON.
    ''' </summary>
    Private Shared Sub Refuse(ByVal oContext As HttpListenerContext, ByVal nStatus As Integer, ByVal sReason As String)
        Dim aBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sReason)
        oContext.Response.StatusCode = nStatus
        oContext.Response.ContentType = "text/plain"
        oContext.Response.OutputStream.Write(aBytes, 0, aBytes.Length)
    End Sub

    ''' <summary>
    ''' Reads a multipart/form-data body, where each part opens with "--" and the boundary on a
    ''' line of its own and the last delimiter has "--" after the boundary. The myFile part is
    ''' stored in the folder's documents folder, and the profile part's doc_profile, with the new
    ''' id, is returned as data. Nothing when the body lacks either part.
    ''' </summary>
    Private Function Upload(ByVal sFolderId As String, ByVal oRequest As HttpListenerRequest) As Object
        ' Latin-1 maps each byte to one character, so the file bytes come back unchanged.
        Dim oLatin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Dim sBoundary As String = oRequest.ContentType.Substring(oRequest.ContentType.IndexOf("boundary=") + 9)
        Dim sBody As String = oLatin1.GetString(New BinaryReader(oRequest.InputStream).ReadBytes(CInt(oRequest.ContentLength64)))
        ' The first piece is the preamble, and the last one follows the closing delimiter.
        Dim aParts() As String = (vbCrLf & sBody).Split({vbCrLf & "--" & sBoundary}, StringSplitOptions.None)
        If Not aParts(aParts.Length - 1).StartsWith("--") Then Return Nothing
        Dim oProfile As Dictionary(Of String, Object) = Nothing
        Dim sFile As String = Nothing
        For i As Integer = 1 To aParts.Length - 2
            Dim nContent As Integer = aParts(i).IndexOf(vbCrLf & vbCrLf)
            If nContent < 0 Then Return Nothing
            Dim sHeaders As String = aParts(i).Substring(0, nContent)
            Dim sContent As String = aParts(i).Substring(nContent + 4)
            Dim oFileName As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sHeaders, "name=""myFile""; filename=""([^""]+)""")
            If sHeaders.Contains("name=""profile""") Then
                oProfile = moSerializer.DeserializeObject(System.Text.Encoding.UTF8.GetString(oLatin1.GetBytes(sContent)))("doc_profile")
            ElseIf oFileName.Success Then
                sFile = Path.Combine(msContentFolder, "documents", sFolderId, Path.GetFileName(oFileName.Groups(1).Value))
                Directory.CreateDirectory(Path.GetDirectoryName(sFile))
                File.WriteAllBytes(sFile, oLatin1.GetBytes(sContent))
            End If
        Next
        If oProfile Is Nothing OrElse sFile Is Nothing Then Return Nothing
        oProfile("id") = sFolderId & "/" & Path.GetFileName(sFile)
        Return New Dictionary(Of String, Object) From {{"data", oProfile}}
    End Function

    ''' <summary>
    ''' custom1 (client) and custom2 (matter) must match whole, ignoring case; anywhere is looked
    ''' for in the name, client and matter.
    ''' </summary>
    Private Shared Function Found(ByVal oWorkspace As Dictionary(Of String, Object), ByVal oQuery As NameValueCollection) As Boolean
        For Each sKey As String In {"custom1", "custom2"}
            If oQuery(sKey) IsNot Nothing AndAlso Not String.Equals(Value(oWorkspace, sKey), oQuery(sKey), StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        If oQuery("anywhere") Is Nothing Then Return True
        Dim sText As String = Value(oWorkspace, "name") & vbLf & Value(oWorkspace, "custom1") & vbLf & Value(oWorkspace, "custom2")
        Return sText.IndexOf(oQuery("anywhere"), StringComparison.OrdinalIgnoreCase) > -1
    End Function

    ''' <summary>
    ''' The page from offset, at most limit items, and the count of all items when total=true.
    ''' Items are shown without their folders but with has_subfolders.
    ''' </summary>
    Private Shared Function Page(ByVal oItems As IEnumerable(Of Object), ByVal oQuery As NameValueCollection) As Dictionary(Of String, Object)
        Dim oAll As List(Of Object) = oItems.ToList
        Dim nOffset As Integer = CInt(oQuery("offset"))
        Dim nLimit As Integer = CInt(oQuery("limit"))
        Dim oResult As New Dictionary(Of String, Object)
        oResult("data") = oAll.Skip(nOffset).Take(nLimit).Select(
            Function(oItem)
                Dim oShown As New Dictionary(Of String, Object)(CType(oItem, Dictionary(Of String, Object)))
                oShown.Remove("folders")
                oShown("has_subfolders") = Children(oItem).Length > 0
                Return oShown
            End Function).ToArray
        If oQuery("total") = "true" Then oResult("total_count") = oAll.Count
        Return oResult
    End Function

    Private Shared Function Children(ByVal oItem As Dictionary(Of String, Object)) As Object()
        If oItem.ContainsKey("folders") Then Return oItem("folders")
        Return New Object() {}
    End Function

    Private Shared Function Value(ByVal oItem As Dictionary(Of String, Object), ByVal sKey As String) As String
        If oItem.ContainsKey(sKey) Then Return CStr(oItem(sKey))
        Return String.Empty
    End Function

End Class
