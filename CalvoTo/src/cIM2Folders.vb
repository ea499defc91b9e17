' Fetches folder listings from the REST service and models the folders. GetFolders lists a
' workspace's children and GetSubFolders a folder's subfolders, each with one authenticated GET
' whose JSON body is deserialized into a cIM2Folders holding data and total_count. cIM2Folder
' exposes the server's fields, loads its subfolders lazily through GetSubFolders on first access
' to SubFolders, and builds a backslash-joined QualifiedName from the parent name that
' GetSubFolders sets. Both fetchers read the base URL and token from
' cIM2Login.CurrentAuthentication. A failed request comes back as an empty cIM2Folders carrying
' error text rather than as an exception.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Net

''' <summary>
''' One folder as returned by the server; JavaScriptSerializer fills the public properties by
''' matching JSON field names, while the private fields hold client-side state it never sets.
''' </summary>
Public Class cIM2Folder
    Public Property id As String
    Public Property name As String
    Public Property edit_date As DateTime
    Public Property custom3 As String
    Public Property database As String
    Public Property default_security As String
    Public Property description As String
    Public Property folder_type As String
    Public Property has_subfolders As Boolean
    Public Property is_container_saved_search As Boolean
    Public Property is_content_saved_search As Boolean
    Public Property is_external_as_normal As Boolean
    Public Property is_hidden As Boolean
    Public Property location As String
    Public Property owner As String
    Public Property owner_description As String
    Public Property parent_id As String
    Public Property view_type As String
    Public Property workspace_id As String
    Public Property workspace_name As String
    Public Property wstype As String
    Public Property target As cIM2FolderTarget

    ''' <summary>
    ''' Cached subfolder list; stays Nothing when the folder reports no subfolders.
    ''' </summary>
    Private moSubFolders As List(Of cIM2Folder) = Nothing
    ''' <summary>
    ''' Set before the fetch, so the server is asked at most once per instance, even when the fetch
    ''' fails or returns nothing.
    ''' </summary>
    Private mbSubFoldersRetrieved As Boolean
    ''' <summary>
    ''' Shared by all folders, so setting it changes the outcome of every later Search call.
    ''' </summary>
    Public Shared SearchValue As String
    Private msQualifiedParentName As String = String.Empty

    ''' <summary>
    ''' GetSubFolders passes the parent's plain name, not the parent's own QualifiedName, so the
    ''' prefix only ever holds one level.
    ''' </summary>
    Public Sub SetQualifiedParentName(ByVal sQualifiedParentName As String)
        msQualifiedParentName = sQualifiedParentName
    End Sub

    ''' <summary>
    ''' Example: parent name "Reports" and name "Drafts" give "Reports\Drafts"; a child of Drafts
    ''' gets "Drafts\Final", because only the direct parent's name is stored.
    ''' </summary>
    Public ReadOnly Property QualifiedName As String
        Get
            If String.IsNullOrEmpty(msQualifiedParentName) Then
                Return name
            Else
                Return msQualifiedParentName & "\" & name
            End If
        End Get
    End Property

    ''' <summary>
    ''' Case-insensitive substring match of SearchValue against name or id under the current
    ''' culture. An empty or unset SearchValue matches every folder, and a folder with both name and
    ''' id empty matches nothing otherwise. The signature fits Predicate(Of cIM2Folder), for example
    ''' for List.FindAll.
    ''' </summary>
    Public Shared Function Search(ByVal oFolder As cIM2Folder) As Boolean
        If String.IsNullOrEmpty(SearchValue) Then Return True
        With oFolder
            If Not String.IsNullOrEmpty(.name) Then
                If .name.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then Return True
            End If
            If Not String.IsNullOrEmpty(.id) Then
                If .id.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then Return True
            End If
        End With
        Return False
    End Function

    ''' <summary>
    ''' The first Get calls GetSubFolders only when has_subfolders is True, and later Gets return
    ''' the cached value. Only .data is kept, so a failed request leaves an empty list and its error
    ''' text is dropped. When has_subfolders is False the result is Nothing.
    ''' </summary>
    Public ReadOnly Property SubFolders As List(Of cIM2Folder)
        Get
            If mbSubFoldersRetrieved Then
                Return moSubFolders
            Else
                mbSubFoldersRetrieved = True
                If has_subfolders Then
                    moSubFolders = cIM2Folders.GetSubFolders(Me).data
                End If
                Return moSubFolders
            End If
        End Get
    End Property
End Class

#Region "Support"
''' <summary>
''' Result of a folder listing: data and total_count come from the JSON response, while the error
''' state is set only through SetErrorText.
''' </summary>
Public Class cIM2Folders

    Public Property data As List(Of cIM2Folder)
    Public Property total_count As Integer

    Private mbError As Boolean = False
    Private msErrorText As String

    ''' <summary>
    ''' Zero means no sort; each field has an odd ascending value followed by its even descending
    ''' value, for example nameAsc 3 and nameDesc 4.
    ''' </summary>
    Public Enum lvFolderSort As Integer
        None = 0
        idAsc = 1
        idDesc = 2
        nameAsc = 3
        nameDesc = 4
        editAsc = 5
        editDesc = 6
        typeAsc = 7
        typeDesc = 8
    End Enum

    ''' <summary>
    ''' Empty string when no error was recorded; otherwise the stored text, with "unknown error" as
    ''' a fallback.
    ''' </summary>
    Public Function GetErrorText() As String
        If mbError Then
            If String.IsNullOrEmpty(msErrorText) Then
                Return "unknown error"
            Else
                Return msErrorText
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Marks the result as failed and stores "unknown error" for an empty or Nothing message, so
    ''' GetErrorText never returns empty after this call.
    ''' </summary>
    Friend Sub SetErrorText(ByVal sValue As String)

        mbError = True

        If String.IsNullOrEmpty(sValue) Then
            msErrorText = "unknown error"
        Else
            msErrorText = sValue
        End If

    End Sub

    ''' <summary>
    ''' Sorting is allowed only when the whole set is loaded: with total_count 120 and 100 items in
    ''' data it returns False, and with 120 items it returns True.
    ''' </summary>
    Public Function CanSort() As Boolean

        If data Is Nothing Then Return False
        If data.Count < total_count Then Return False

        Return True

    End Function

    Public Shared Function GetFolders(ByVal oWorkspace As cIM2WorkSpace) As cIM2Folders
        Dim oReadFolders As cIM2Folders = Nothing
        Dim oFolders As cIM2Folders = Nothing

        Dim oHTTPWebResponse As HttpWebResponse = Nothing
        Dim oRequest As HttpWebRequest
        Dim sResponse As String
        Dim oResponseStream As StreamReader
        Dim oJSONSerializer As JavaScriptSerializer

        Try

            oFolders = New cIM2Folders
            oFolders.data = New List(Of cIM2Folder)

            ' limit=9999&offset=0 requests the whole list as one page; CanSort later compares the
            ' returned total_count with the count actually received.
            Dim sURL As String = cIM2Login.CurrentAuthentication.BaseURL & "/workspaces/" & oWorkspace.id & "/children?total=true"
            sURL &= "&limit=9999&offset=0"

            oRequest = DirectCast(HttpWebRequest.Create(sURL), HttpWebRequest)
            ' Reading CurrentAuthentication can trigger a fresh login when the cached session's
            ' logoff time has passed.
            oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            oRequest.Method = "GET"

            Try
                oHTTPWebResponse = DirectCast(oRequest.GetResponse, HttpWebResponse)
            Catch ex As Exception
                oReadFolders = New cIM2Folders
                oReadFolders.data = New List(Of cIM2Folder)
                oReadFolders.total_count = 0
                oReadFolders.SetErrorText("Error performing request: " & ex.Message)
                Return oReadFolders
            End Try

            If oHTTPWebResponse IsNot Nothing Then
                oResponseStream = New StreamReader(oHTTPWebResponse.GetResponseStream())
                sResponse = oResponseStream.ReadToEnd()
                oResponseStream.Dispose()

                oJSONSerializer = New JavaScriptSerializer()
                ' Raises the serializer's length cap so large listings do not fail
                ' deserialization.
                oJSONSerializer.MaxJsonLength = 1000000000
                oReadFolders = oJSONSerializer.Deserialize(Of cIM2Folders)(sResponse)

                ' Copies the values into the result created above. Deserialization exceptions are
                ' not caught here and propagate once Finally has run.
                oFolders.total_count = oReadFolders.total_count
                oFolders.data.AddRange(oReadFolders.data)

            End If

        Finally
            ' Each close and dispose step has its own Try, so a failure in one neither skips the
            ' others nor replaces the method's result or exception.
            If oHTTPWebResponse IsNot Nothing Then
                Try
                    oHTTPWebResponse.Close()
                Catch
                End Try
                Try
                    If oHTTPWebResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oHTTPWebResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oHTTPWebResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch ex2 As Exception
                End Try
                Try
                    With oHTTPWebResponse
                        Try
                            .Dispose()
                        Catch ex2 As Exception
                        End Try
                    End With
                Catch ex2 As Exception
                End Try
                oHTTPWebResponse = Nothing
            End If
        End Try

        Return oFolders

    End Function

    ''' <summary>
    ''' Same request pattern as GetFolders, but against the folder's subfolders endpoint; afterwards
    ''' each child gets oFolder.name as its qualified parent name.
    ''' </summary>
    Public Shared Function GetSubFolders(ByVal oFolder As cIM2Folder) As cIM2Folders
        Dim oReadFolders As cIM2Folders = Nothing
        Dim oFolders As cIM2Folders

        Dim oHTTPWebResponse As HttpWebResponse = Nothing
        Dim oRequest As HttpWebRequest
        Dim sResponse As String
        Dim oResponseStream As StreamReader
        Dim oJSONSerializer As JavaScriptSerializer

        Try

            oFolders = New cIM2Folders
            oFolders.data = New List(Of cIM2Folder)

            Dim sURL As String = cIM2Login.CurrentAuthentication.BaseURL & "/folders/" & oFolder.id & "/subfolders?total=true"
            sURL &= "&limit=9999&offset=0"

            oRequest = DirectCast(HttpWebRequest.Create(sURL), HttpWebRequest)
            oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            oRequest.Method = "GET"
            Try
                oHTTPWebResponse = DirectCast(oRequest.GetResponse, HttpWebResponse)
            Catch ex As Exception
                oReadFolders = New cIM2Folders
                oReadFolders.data = New List(Of cIM2Folder)
                oReadFolders.total_count = 0
                oReadFolders.SetErrorText("Error performing request: " & ex.Message)
                Return oReadFolders
            End Try

            If oHTTPWebResponse IsNot Nothing Then
                oResponseStream = New StreamReader(oHTTPWebResponse.GetResponseStream())
                sResponse = oResponseStream.ReadToEnd()
                oResponseStream.Dispose()

                oJSONSerializer = New JavaScriptSerializer()
                oJSONSerializer.MaxJsonLength = 1000000000
                oReadFolders = oJSONSerializer.Deserialize(Of cIM2Folders)(sResponse)

                oFolders.total_count = oReadFolders.total_count
                oFolders.data.AddRange(oReadFolders.data)

            End If

        Finally
            If oHTTPWebResponse IsNot Nothing Then
                Try
                    oHTTPWebResponse.Close()
                Catch
                End Try
                Try
                    If oHTTPWebResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oHTTPWebResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oHTTPWebResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch ex2 As Exception
                End Try
                Try
                    With oHTTPWebResponse
                        Try
                            .Dispose()
                        Catch ex2 As Exception
                        End Try
                    End With
                Catch ex2 As Exception
                End Try
                oHTTPWebResponse = Nothing
            End If
        End Try

        ' Reached only on the success path; the error path has already returned, with no children
        ' to label.
        For Each oChild As cIM2Folder In oFolders.data
            oChild.SetQualifiedParentName(oFolder.name)
        Next

        Return oFolders

    End Function

End Class
#End Region
