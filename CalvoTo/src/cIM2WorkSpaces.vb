' Searches the iManage Work workspaces endpoint and returns one page of workspace shortcuts
' together with the total match count. GetWorkspaces takes the base URL and token from
' cIM2Login.CurrentAuthentication, sends a GET, renames the JSON keys "class" and "operator", and
' deserialises the reply into a cIM2WorkSpaces of data plus total_count. A failed request yields
' an empty result carrying error text instead of an exception. Callers can filter the returned
' list through the shared SearchValue with cIM2WorkSpace.Search, and order it with the comparer
' classes, once CanSort confirms the whole result set is present.
Imports System.Net
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Web

''' <summary>
''' A Workspace. This is actually a shortcut to a Workspace, 
''' you need to request a proper Workspace from cImanageWork.GetWorkspace to get the metadata
''' </summary>
Public Class cIM2WorkSpace
    Public Property id As String
    Public Property name As String
    Public Property edit_date As Date
    Public Property document_number As Integer

    Public Property activity_date As Date
    Public Property custom1 As String
    Public Property custom2 As String
    Public Property author As String
    ''' <summary>
    ''' Filled from the JSON key "class", which GetWorkspaces renames before deserialising, so this
    ''' name must stay in step with that Replace call.
    ''' </summary>
    Public Property workspaceclass As String
    Public Property content_type As String
    Public Property create_date As Date
    Public Property [database] As String
    Public Property default_security As String
    Public Property edit_profile_date As Date
    Public Property file_create_date As Date
    Public Property file_edit_date As Date
    Public Property has_attachment As Boolean
    Public Property has_subfolders As Boolean
    Public Property in_use As Boolean
    Public Property indexable As Boolean
    Public Property is_checked_out As Boolean
    Public Property is_container_saved_search As Boolean
    Public Property is_content_saved_search As Boolean
    Public Property is_external As Boolean
    Public Property is_external_as_normal As Boolean
    Public Property is_hidden As Boolean
    Public Property is_hipaa As Boolean
    Public Property iwl As String
    Public Property last_user As String
    Public Property location As String
    ''' <summary>
    ''' Filled from the JSON key "operator" through the same rename in GetWorkspaces.
    ''' </summary>
    Public Property workspaceoperator As String
    Public Property owner As String
    Public Property owner_description As String
    Public Property retain_days As Integer
    Public Property size As Integer
    Public Property subtype As String
    Public Property type As String
    Public Property version As String
    Public Property workspace_id As String
    Public Property wstype As String


    ''' <summary>
    ''' if custom1 and custom2 have values, then assume that together they uniquely define 1 IManage matter
    ''' </summary>
    ''' <returns></returns>
    Public Function IManageMatterCode() As String
        ' Both parts are required: custom1 "1234" with custom2 "0001" gives "1234.0001", and if
        ' either is empty the result is empty.
        If String.IsNullOrEmpty(custom1) Then Return String.Empty
        If String.IsNullOrEmpty(custom2) Then Return String.Empty
        Return custom1 & "." & custom2
    End Function

    ''' <summary>
    ''' Shared by every instance, so one filter value applies to all lists at once; set it before
    ''' filtering, and leave it empty to match everything.
    ''' </summary>
    Public Shared SearchValue As String

    ''' <summary>
    ''' Has the shape of a Predicate(Of cIM2WorkSpace), so it can be passed to List.FindAll.
    ''' </summary>
    Public Shared Function Search(oWorkspace As cIM2WorkSpace) As Boolean
        If String.IsNullOrEmpty(SearchValue) Then Return True
        With oWorkspace
            ' Case-insensitive substring match, tried on name first and then on id; a missing name
            ' or id is skipped rather than raising an error.
            If Not String.IsNullOrEmpty(.name) AndAlso .name.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then Return True
            If Not String.IsNullOrEmpty(.id) AndAlso .id.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then Return True
        End With
        Return False
    End Function

End Class

''' <summary>
''' Ascending by id after lowercasing both sides; a missing id counts as "" and so sorts first. The
''' &lt; and &gt; operators follow the project's Option Compare setting.
''' </summary>
Public Class cIM2WorkspaceCompareidasc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare

        Dim xid As String
        Dim yid As String

        If String.IsNullOrEmpty(x.id) Then xid = "" Else xid = x.id.ToLower
        If String.IsNullOrEmpty(y.id) Then yid = "" Else yid = y.id.ToLower

        If xid < yid Then
            Return -1
        Else
            If xid > yid Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function
End Class

''' <summary>
''' Mirror of the ascending id comparer with the signs swapped, so missing ids sort last.
''' </summary>
Public Class cIM2WorkspaceCompareiddesc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare

        Dim xid As String
        Dim yid As String

        If String.IsNullOrEmpty(x.id) Then xid = "" Else xid = x.id.ToLower
        If String.IsNullOrEmpty(y.id) Then yid = "" Else yid = y.id.ToLower

        If xid < yid Then
            Return 1
        Else
            If xid > yid Then
                Return -1
            Else
                Return 0
            End If
        End If

    End Function
End Class

''' <summary>
''' Ascending by lowercased name; a missing name counts as "" and sorts first.
''' </summary>
Public Class cIM2WorkspaceComparenameasc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare

        Dim xname As String
        Dim yname As String

        If String.IsNullOrEmpty(x.name) Then xname = "" Else xname = x.name.ToLower
        If String.IsNullOrEmpty(y.name) Then yname = "" Else yname = y.name.ToLower

        If xname < yname Then
            Return -1
        Else
            If xname > yname Then
                Return 1
            Else
                Return 0
            End If
        End If

    End Function
End Class

''' <summary>
''' Descending by lowercased name, so missing names sort last.
''' </summary>
Public Class cIM2WorkspaceComparenamedesc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare

        Dim xname As String
        Dim yname As String

        If String.IsNullOrEmpty(x.name) Then xname = "" Else xname = x.name.ToLower
        If String.IsNullOrEmpty(y.name) Then yname = "" Else yname = y.name.ToLower

        If xname < yname Then
            Return 1
        Else
            If xname > yname Then
                Return -1
            Else
                Return 0
            End If
        End If

    End Function
End Class

''' <summary>
''' Ascending by edit_date; a workspace whose reply had no edit date keeps Date.MinValue and sorts
''' first.
''' </summary>
Public Class cIM2WorkspaceCompareeditasc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        If x.edit_date < y.edit_date Then
            Return -1
        Else
            If x.edit_date > y.edit_date Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

End Class

''' <summary>
''' Descending by edit_date, so the most recently edited workspace comes first.
''' </summary>
Public Class cIM2WorkspaceCompareeditdesc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        If x.edit_date < y.edit_date Then
            Return 1
        Else
            If x.edit_date > y.edit_date Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function

End Class

''' <summary>
''' Ascending by document_number; an absent number stays 0.
''' </summary>
Public Class cIM2WorkspaceComparedocasc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        If x.document_number < y.document_number Then
            Return -1
        Else
            If x.document_number > y.document_number Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function

End Class

Public Class cIM2WorkspaceComparedocdesc : Implements IComparer(Of cIM2WorkSpace)

    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        If x.document_number < y.document_number Then
            Return 1
        Else
            If x.document_number > y.document_number Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function

End Class

''' <summary>
''' Class to encapsulate searching for workspace shortcuts
''' </summary>
Public Class cIM2WorkSpaces

    ''' <summary>
    ''' a list of found workspaces
    ''' </summary>
    ''' <returns></returns>
    Public Property data As List(Of cIM2WorkSpace)

    ''' <summary>
    ''' total number of matching workspaces
    ''' </summary>
    ''' <returns></returns>
    Public Property total_count As Integer

    ''' <summary>
    ''' Kept separate from the text, so an error flagged with blank text still reports as an error.
    ''' </summary>
    Private mbError As Boolean = False
    Private msErrorText As String
    ''' <summary>
    ''' Returns an empty string when no error was recorded, which lets callers test the result with
    ''' String.IsNullOrEmpty.
    ''' </summary>
    Public Function GetErrorText() As String
        If mbError Then
            If String.IsNullOrEmpty(msErrorText) Then Return "unknown error"
            Return msErrorText
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Always marks the result as failed, even when the text is empty.
    ''' </summary>
    Friend Sub SetErrorText(sValue As String)
        mbError = True
        If String.IsNullOrEmpty(sValue) Then msErrorText = "unknown error" Else msErrorText = sValue
    End Sub

    ''' <summary>
    ''' Sorting is allowed only when every match is in memory: with total_count 120 and 50 items in
    ''' data this is False, because a sort would order only the current page.
    ''' </summary>
    Public Function CanSort() As Boolean
        If data Is Nothing Then Return False
        If data.Count < total_count Then Return False
        Return True
    End Function

    ''' <summary>
    ''' None is the first member, so an unset variable of this type means no sort.
    ''' </summary>
    Public Enum lvWorkspaceSort
        None
        idAsc
        idDesc
        nameAsc
        nameDesc
        editAsc
        editDesc
    End Enum

    ''' <summary>
    ''' Builds the paged search request, sends it and deserialises the reply. It returns Nothing
    ''' only when no response object was obtained.
    ''' </summary>
    Public Shared Function GetWorkspaces(sSearch As String, sClient As String, sMatterNumber As String, nPageSize As Integer, nFromItem As Integer) As cIM2WorkSpaces

        Dim oResult As cIM2WorkSpaces = Nothing

        Dim oReader As StreamReader
        Dim oRequest As System.Net.HttpWebRequest
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim sURL As String
        Dim ex As Exception
        Dim sResponse As String
        Dim serializer As JavaScriptSerializer

        Try
            ' Bad paging input is corrected rather than rejected: a page size of 0 becomes 10 and
            ' an offset of -5 becomes 0.
            If nPageSize < 1 Then nPageSize = 10
            If nFromItem < 0 Then nFromItem = 0
            ' With page size 25 and from item 50 the query is "?limit=25&offset=50&total=true".
            ' CurrentAuthentication must already be set, because this line sits outside the inner
            ' Catch and any error here reaches the caller.
            sURL = cIM2Login.CurrentAuthentication.BaseURL & "/workspaces/search?limit=" & nPageSize.ToString & "&offset=" & nFromItem.ToString & "&total=true"

            ' Each optional filter is URL-encoded and added only when it has a value. Client and
            ' matter number go to custom1 and custom2, the same pair that IManageMatterCode joins.
            If Not String.IsNullOrEmpty(sSearch) Then sURL &= "&anywhere=" & HttpUtility.UrlEncode(sSearch)
            If Not String.IsNullOrEmpty(sClient) Then sURL &= "&custom1=" & HttpUtility.UrlEncode(sClient)
            If Not String.IsNullOrEmpty(sMatterNumber) Then sURL &= "&custom2=" & HttpUtility.UrlEncode(sMatterNumber)

            oRequest = WebRequest.Create(sURL)
            ' The session token from login authorises the request.
            oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            oRequest.Method = "GET"
            Try
                ' GetResponse throws for failed connections and for error status codes. That case
                ' becomes an empty list with total_count 0 and error text, and the Finally block
                ' still runs with no response to close.
                oResponse = oRequest.GetResponse()
            Catch ex
                oResult = New cIM2WorkSpaces
                oResult.data = New List(Of cIM2WorkSpace)
                oResult.total_count = 0
                oResult.SetErrorText("Error performing request: " & ex.Message)
                Return oResult
            End Try
            If oResponse IsNot Nothing Then

                oReader = New StreamReader(oResponse.GetResponseStream)
                sResponse = oReader.ReadToEnd
                oReader.Dispose()

                serializer = New JavaScriptSerializer
                ' JavaScriptSerializer matches keys to property names, so these two keys are
                ' renamed in the raw text to reach workspaceclass and workspaceoperator.
                sResponse = sResponse.Replace("""class"":", """workspaceclass"":")
                sResponse = sResponse.Replace("""operator"":", """workspaceoperator"":")

                ' Fills data and total_count from the top-level keys. A result built here has no
                ' error flagged.
                oResult = serializer.Deserialize(Of cIM2WorkSpaces)(sResponse)



            End If

        Finally
            ' Each close and dispose step is wrapped on its own, so a failure in one step neither
            ' skips the others nor replaces an exception already leaving the method.
            If oResponse IsNot Nothing Then
                Try
                    oResponse.Close()
                Catch

                End Try
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch

                        End Try
                    End If
                Catch ex

                End Try
                Try
                    Try
                        oResponse.Dispose()
                    Catch ex

                    End Try
                Catch ex

                End Try
                oResponse = Nothing
            End If
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Searches without client or matter filters.
    ''' </summary>
    Public Shared Function GetWorkspaces(sSearch As String, nPageSize As Integer, nFromItem As Integer) As cIM2WorkSpaces
        Return GetWorkspaces(sSearch, String.Empty, String.Empty, nPageSize, nFromItem)
    End Function

End Class
