' Fetches document lists from a REST service and uploads a file as a new document, keeping the
' results and any error text in a cIM2Documents instance. Both list functions build a
' /documents/search URL from the shared cIM2Login.CurrentAuthentication base URL and token. They
' page through the JSON replies, rename keys that clash with Visual Basic keywords, deserialize
' each page into a cIM2Documents and gather the items into one list. Searching and sorting then
' run locally on that list, so either option forces every page to be loaded first. The upload
' builds a multipart body holding a JSON profile and the raw file bytes, then posts it to the
' folder's documents endpoint. Option Strict Off is what allows the late-bound error lookup and
' the implicit narrowing conversions used below.
Option Strict Off

Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Linq
Imports System.Xml.Linq
Imports System.Web.Script.Serialization
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web
''' <summary>
''' Serves two roles: it is the deserialization target for one page of the search reply (its data
''' and total_count properties), and it is the result the callers receive, carrying an error flag
''' and text alongside the list.
''' </summary>
Friend Class cIM2Documents

    ''' <summary>
    ''' Chooses a local sort after loading. None keeps the server's order and is the only value that
    ''' still allows real paging with the caller's limit and offset.
    ''' </summary>
    Friend Enum lvDocumentSort
        None
        idAsc
        idDesc
        nameAsc
        nameDesc
        editAsc
        editDesc
        typeAsc
        typeDesc
    End Enum
    ''' <summary>
    ''' Error state is a flag plus text. Callers should test GetErrorText for an empty result rather
    ''' than read these fields.
    ''' </summary>
    Private mbError As Boolean = False
    Private msErrorText As String
    ''' <summary>
    ''' Returns an empty string when no error is set. When an error is set but has no text, returns
    ''' "unknown error".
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
    ''' Setting any error, even an empty one, raises the flag. An empty or null value is stored as
    ''' "unknown error", so GetErrorText is never empty after this call.
    ''' </summary>
    Friend Sub SetErrorText(ByVal sValue As String)
        mbError = True
        If String.IsNullOrEmpty(sValue) Then
            msErrorText = "unknown error"
        Else
            msErrorText = sValue
        End If
    End Sub
    Friend Sub ClearError()
        mbError = False
        msErrorText = String.Empty
    End Sub
    ''' <summary>
    ''' Local sorting is only meaningful when every item is loaded. For example, with 50 of 120
    ''' items in data this returns False, and with 120 of 120 it returns True.
    ''' </summary>
    Public Function CanSort() As Boolean
        If data Is Nothing Then Return False
        If Me.data.Count < Me.total_count Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Lists documents, optionally limited to a workspace scope. With no search and no sort it
    ''' fetches one page of nPageSize starting at nFromItem; otherwise it fetches everything, then
    ''' filters and sorts in memory.
    ''' </summary>
    Public Shared Function GetWorkspaceDocuments(ByVal oWorkspace As cIM2WorkSpace, ByVal sSearch As String, ByVal nSortby As lvDocumentSort, ByVal nPageSize As Integer, ByVal nFromItem As Integer) As cIM2Documents

        Dim oReadStream As StreamReader = Nothing
        Dim oRequest As HttpWebRequest
        Dim oResponse As HttpWebResponse = Nothing
        Dim sURL As String
        Dim oReadDocuments As cIM2Documents = Nothing
        Dim oDocuments As New cIM2Documents
        oDocuments.data = New List(Of cIM2Document)
        Try

            ' A page size below 1 becomes 0, and a negative offset becomes 0; both values go into
            ' the URL unchanged apart from this.
            If nPageSize < 1 Then nPageSize = 0
            If nFromItem < 0 Then nFromItem = 0
            ' Or evaluates both sides. If either a search text or a sort is given, the caller's
            ' paging is overridden with pages of 9999 from offset 0, because filtering or sorting
            ' only part of the set would give wrong results.
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then
                nPageSize = 9999
                nFromItem = 0
            End If
            ' Each pass requests one page and appends its items. For a total of 25000 with pages
            ' of 9999, the offsets are 0, 9999 and 19998, and the loop ends after the third page
            ' when the count reaches 25000.
            Do


                ' total=true asks the server for total_count, which the loop uses to decide when
                ' all pages are in.
                sURL = cIM2Login.CurrentAuthentication.BaseURL & "/documents/search?total=true"
                sURL = sURL & "&limit=" & nPageSize.ToString & "&offset=" & nFromItem.ToString
                If oWorkspace IsNot Nothing Then
                    sURL = sURL & "&scope=" & System.Web.HttpUtility.UrlEncode(oWorkspace.id)
                End If
                ' WebRequest.Create returns a WebRequest; the assignment to HttpWebRequest relies
                ' on the implicit cast that Option Strict Off permits.
                oRequest = System.Net.WebRequest.Create(sURL)
                oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
                oRequest.Method = "GET"
                Try
                    oResponse = oRequest.GetResponse
                Catch ex As Exception
                    ' Any request failure returns a fresh error result with an empty list and a
                    ' count of 0. Pages already gathered in oDocuments are not returned.
                    oReadDocuments = New cIM2Documents
                    oReadDocuments.data = New List(Of cIM2Document)
                    oReadDocuments.total_count = 0
                    oReadDocuments.SetErrorText("Error performing request: " & ex.Message)
                    Return oReadDocuments
                End Try
                If Not oResponse Is Nothing Then
                    oReadStream = New System.IO.StreamReader(oResponse.GetResponseStream())

                    Dim sResponse As String = oReadStream.ReadToEnd()
                    oReadStream.Dispose()
                    Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
                    ' Class, Operator and To are Visual Basic keywords, so these JSON keys are
                    ' renamed before binding. The replacement is plain text, so any string value
                    ' containing the same quoted key followed by a colon is rewritten too.
                    sResponse = sResponse.Replace("""class"":", """documentclass"":")
                    sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
                    sResponse = sResponse.Replace("""to"":", """sentto"":")
                    serializer.MaxJsonLength = 1000000000
                    ' oReadDocuments here only holds the page just read. Its items are copied into
                    ' oDocuments.
                    oReadDocuments = serializer.Deserialize(Of cIM2Documents)(sResponse)
                    oDocuments.total_count = oReadDocuments.total_count
                    oDocuments.data.AddRange(oReadDocuments.data)
                End If
                ' A page size under 9999 means the caller is paging, so only one request is made.
                If nPageSize < 9999 Then Exit Do
                ' Stops once the gathered count reaches the server's total_count.
                If oDocuments.data.Count >= oDocuments.total_count Then Exit Do
                nFromItem = nFromItem + nPageSize
            Loop

            'search
            If Not String.IsNullOrEmpty(sSearch) Then
                ' SearchValue is shared state read by the cIM2Document.Search predicate, so it
                ' must be set right before FindAll runs.
                cIM2Document.SearchValue = sSearch
                oDocuments.data = oDocuments.data.FindAll(AddressOf cIM2Document.Search)
            End If
            'sort list
            Dim oSort As System.Collections.Generic.IComparer(Of cIM2Document)
            ' Each case sorts the whole list with the matching comparer; None, or any value not
            ' listed, leaves the order as received.
            Select Case nSortby
                Case lvDocumentSort.typeAsc
                    oSort = New cIM2DocumentComparewstypeasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.typeDesc
                    oSort = New cIM2DocumentComparewstypedesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.idAsc
                    oSort = New cIM2DocumentCompareidasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.idDesc
                    oSort = New cIM2DocumentCompareiddesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.nameAsc
                    oSort = New cIM2DocumentComparenameasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.nameDesc
                    oSort = New cIM2DocumentComparenamedesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.editAsc
                    oSort = New cIM2DocumentCompareeditasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.editDesc
                    oSort = New cIM2DocumentCompareeditdesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)

            End Select
            ' After a local search or sort, total_count is set to the list size. The result then
            ' reads as complete, and CanSort returns True for it.
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then
                oDocuments.total_count = oDocuments.data.Count
            End If


        Finally

            ' Releases the last response held in oResponse. Each step has its own Try so that a
            ' failing close does not stop the others, and nothing from this cleanup reaches the
            ' caller.
            If oResponse IsNot Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    If oResponse.GetResponseStream() IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream().Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream().Dispose()
                        Catch
                        End Try
                    End If
                Catch closeException As Exception
                End Try
                Try
                    Try
                        oResponse.Dispose()
                    Catch ex As Exception
                    End Try
                Catch disposeException As Exception
                End Try
                oResponse = Nothing
            End If

        End Try

        Return oDocuments

    End Function
    ''' <summary>
    ''' Same flow as GetWorkspaceDocuments, including forced full loading for search or sort and the
    ''' key renaming, but the scope parameter comes from the folder's id.
    ''' </summary>
    Public Shared Function GetFolderDocuments(ByVal oFolder As cIM2Folder, ByVal sSearch As String, ByVal nSortby As lvDocumentSort, ByVal nPageSize As Integer, ByVal nFromItem As Integer) As cIM2Documents

        Dim oReadStream As StreamReader = Nothing
        Dim oRequest As HttpWebRequest
        Dim oResponse As HttpWebResponse = Nothing
        Dim sURL As String
        Dim oReadDocuments As cIM2Documents = Nothing
        Dim oDocuments As New cIM2Documents
        oDocuments.data = New List(Of cIM2Document)
        Try

            If nPageSize < 1 Then nPageSize = 0
            If nFromItem < 0 Then nFromItem = 0
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then
                nPageSize = 9999
                nFromItem = 0
            End If
            Do

                sURL = cIM2Login.CurrentAuthentication.BaseURL & "/documents/search?total=true"
                sURL = sURL & "&limit=" & nPageSize.ToString & "&offset=" & nFromItem.ToString
                If oFolder IsNot Nothing Then
                    sURL = sURL & "&scope=" & System.Web.HttpUtility.UrlEncode(oFolder.id)
                End If
                oRequest = System.Net.WebRequest.Create(sURL)
                oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
                oRequest.Method = "GET"


                Try
                    oResponse = oRequest.GetResponse
                Catch ex As Exception
                    oReadDocuments = New cIM2Documents
                    oReadDocuments.data = New List(Of cIM2Document)
                    oReadDocuments.total_count = 0
                    oReadDocuments.SetErrorText("Error performing request: " & ex.Message)
                    Return oReadDocuments
                End Try
                If Not oResponse Is Nothing Then
                    oReadStream = New System.IO.StreamReader(oResponse.GetResponseStream())

                    Dim sResponse As String = oReadStream.ReadToEnd()
                    oReadStream.Dispose()
                    Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
                    sResponse = sResponse.Replace("""class"":", """documentclass"":")
                    sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
                    sResponse = sResponse.Replace("""to"":", """sentto"":")
                    serializer.MaxJsonLength = 1000000000
                    oReadDocuments = serializer.Deserialize(Of cIM2Documents)(sResponse)
                    oDocuments.total_count = oReadDocuments.total_count
                    oDocuments.data.AddRange(oReadDocuments.data)
                End If
                If nPageSize < 9999 Then Exit Do
                If oDocuments.data.Count >= oDocuments.total_count Then Exit Do
                nFromItem = nFromItem + nPageSize
            Loop

            'search
            If Not String.IsNullOrEmpty(sSearch) Then
                cIM2Document.SearchValue = sSearch
                oDocuments.data = oDocuments.data.FindAll(AddressOf cIM2Document.Search)
            End If
            'sort list
            Dim oSort As System.Collections.Generic.IComparer(Of cIM2Document)
            Select Case nSortby
                Case lvDocumentSort.typeAsc
                    oSort = New cIM2DocumentComparewstypeasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.typeDesc
                    oSort = New cIM2DocumentComparewstypedesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.idAsc
                    oSort = New cIM2DocumentCompareidasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.idDesc
                    oSort = New cIM2DocumentCompareiddesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.nameAsc
                    oSort = New cIM2DocumentComparenameasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.nameDesc
                    oSort = New cIM2DocumentComparenamedesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.editAsc
                    oSort = New cIM2DocumentCompareeditasc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)
                Case lvDocumentSort.editDesc
                    oSort = New cIM2DocumentCompareeditdesc
                    oDocuments.data.Sort(0, oDocuments.data.Count, oSort)

            End Select
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then
                oDocuments.total_count = oDocuments.data.Count
            End If


        Finally

            If oResponse IsNot Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    If oResponse.GetResponseStream() IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream().Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream().Dispose()
                        Catch
                        End Try
                    End If
                Catch closeException As Exception
                End Try
                Try
                    Try
                        oResponse.Dispose()
                    Catch ex As Exception
                    End Try
                Catch disposeException As Exception
                End Try
                oResponse = Nothing
            End If

        End Try

        Return oDocuments

    End Function
    ''' <summary>
    ''' Uploads one local file into a folder and returns a cIM2Documents holding the created
    ''' document. Returns Nothing if the path does not exist, and returns an error result if the
    ''' request fails or the reply cannot be read.
    ''' </summary>
    Public Shared Function UploadDocument(ByVal oFolder As cIM2Folder, ByVal sDocumentPath As String) As cIM2Documents
        Dim oUpload As cIM2DocumentUpload
        Dim oDocuments As New cIM2Documents
        ' The result starts in the error state with "unknown error". Only the success path at the
        ' end clears it, so every early return below reports an error.
        oDocuments.SetErrorText(String.Empty)
        Dim oFileInfo As New System.IO.FileInfo(sDocumentPath)
        If oFileInfo.Exists = False Then Return Nothing
        Dim mimetype As String = System.Web.MimeMapping.GetMimeMapping(sDocumentPath)
        Dim oFileStream As New System.IO.FileStream(sDocumentPath, FileMode.Open, FileAccess.Read)
        Dim oProfile As New cIM2DocumentUploadProfile
        ' Profile fields are filled from the file's size and dates and from the logged-in user.
        ' The type, class, extension and security fields are fixed values here.
        With oProfile.doc_profile
            .name = "minimal"
            .size = oFileInfo.Length
            .type = "ACROBAT"
            .docclass = "DOC"
            .author = cIM2Login.CurrentAuthentication.user.user_id
            .docoperator = cIM2Login.CurrentAuthentication.user.user_id
            .database = oFolder.database
            .edit_date = oFileInfo.LastWriteTime
            .create_date = oFileInfo.CreationTime
            .default_security = "private"
            .last_user = cIM2Login.CurrentAuthentication.user.user_id
            .in_use = False
            .is_checked_out = False
            .extension = "pdf"
            .has_attachment = False
            .is_hipaa = False
        End With
        Dim otrustee As New cIM2DocumentUploadTrustee
        With otrustee
            .name = cIM2Login.CurrentAuthentication.user.full_name
            .id = cIM2Login.CurrentAuthentication.user.user_id
            .access = "full_access"
        End With
        ' The uploading user is added as the only trustee, with full access.
        oProfile.user_trustees.Add(otrustee)

        oUpload = New cIM2DocumentUpload
        oUpload.profile = oProfile

        ' The array bound is Length - 1, giving exactly Length bytes. CInt throws
        ' OverflowException for a length beyond Integer.MaxValue, and a zero-length file gives an
        ' empty array.
        ReDim oUpload.file(CInt(oFileInfo.Length - 1))
        oFileStream.Read(oUpload.file, 0, oFileInfo.Length)
        oFileStream.Dispose()

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
        ' Only the profile is serialized to JSON; the file bytes are sent as a separate multipart
        ' part.
        Dim jsontext As String = serializer.Serialize(oProfile)

        ' Reverses the keyword workaround: the docclass and docoperator property names become the
        ' server's class and operator keys.
        jsontext = jsontext.Replace("""docclass"":", """class"":")
        jsontext = jsontext.Replace("""docoperator"":", """operator"":")


        Dim oResponse As System.Net.HttpWebResponse = Nothing

        ' The boundary comes from the current tick count in hex, so it changes with each call. It
        ' must match the one in the ContentType header.
        Dim boundary As String = String.Format("----------{0}", System.DateTime.Now.Ticks.ToString("x"))

        Dim sURL As String = cIM2Login.CurrentAuthentication.BaseURL & "/folders/" & oFolder.id & "/documents"
        Dim oRequest As System.Net.HttpWebRequest
        oRequest = System.Net.WebRequest.Create(sURL)
        oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
        oRequest.Method = "POST"
        oRequest.Accept = "application/json"
        oRequest.KeepAlive = True
        oRequest.ContentType = "multipart/form-data; boundary=" & boundary


        ' The whole multipart body is assembled in memory first so that its exact length is known
        ' for ContentLength.
        Dim oStream As MemoryStream = New MemoryStream()
        Dim oWriter As StreamWriter = New StreamWriter(oStream)
        oWriter.Write(vbCrLf)
        oWriter.Write("--" & boundary)
        oWriter.Write(vbCrLf)
        oWriter.Write("Content-Disposition: form-data; name=""profile""; Content-Type=""application/json""")
        oWriter.Write(vbCrLf)
        oWriter.Write("charset=utf-8")
        oWriter.Write(vbCrLf)
        oWriter.Write("Content-Transfer-Encoding: 8bit")
        oWriter.Write(vbCrLf)
        oWriter.Write(vbCrLf)
        oWriter.Write(jsontext)
        oWriter.Write(vbCrLf)
        oWriter.Write("--" & boundary)
        oWriter.Write(vbCrLf)

        ' The second part carries the file name from the path and the raw bytes as octet-stream.
        Dim template As String = "Content-Disposition: form-data; name=""myFile""; filename=""{0}""" & vbCrLf & "Content-Type: application/octet-stream; charset=ISO-8859-1" & vbCrLf & vbCrLf
        oWriter.Write(template, System.IO.Path.GetFileName(sDocumentPath))
        ' The writer must be flushed before raw bytes go straight to oStream. Otherwise buffered
        ' header text would land after the file bytes.
        oWriter.Flush()
        oStream.Write(oUpload.file, 0, oUpload.file.Count)
        ' This CRLF and the closing boundary are buffered in the writer and reach oStream at the
        ' final Flush, after the file bytes.
        oWriter.Write(vbCrLf)

        oWriter.Write("--")
        oWriter.Write(boundary)
        oWriter.Write("--")
        oWriter.Write(vbCrLf)
        oWriter.Flush()

        ' ContentLength is set from the finished buffer before the request stream is opened, as
        ' HttpWebRequest requires for a body of known size.
        oRequest.ContentLength = oStream.Length
        Dim oRequestStream As Stream = oRequest.GetRequestStream()
        oStream.WriteTo(oRequestStream)
        oRequestStream.Close()


        Dim oReadStream As System.IO.StreamReader
        Try
            oResponse = oRequest.GetResponse
        Catch ex As Exception
            If oRequestStream IsNot Nothing Then oRequestStream.Dispose()
            Try
                ' For a WebException carrying an HTTP reply, the response is taken so that the
                ' server's error body can be read. For other exceptions the cast yields Nothing
                ' and the plain exception message is used.
                oResponse = TryCast(TryCast(ex, System.Net.WebException).Response, System.Net.HttpWebResponse)
            Catch
            End Try
            Dim sException As String = ex.Message
            If oResponse IsNot Nothing Then
                oReadStream = New System.IO.StreamReader(oResponse.GetResponseStream())
                sException = oReadStream.ReadToEnd()
                oReadStream.Dispose()
                Try
                    Dim oSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
                    Dim oResult As Object = oSerializer.Deserialize(Of Object)(sException)
                    ' Prefers the server's error.message. If the body is not JSON or lacks that
                    ' shape, the raw response text stays as the message.
                    sException = CStr(oResult.item("error").item("message"))

                Catch
                End Try
            End If
            ' Error result: no data list is set, and the flag stays raised with the server's or
            ' the exception's message.
            oDocuments.SetErrorText("Error performing request: " & sException)
            Return oDocuments
        End Try
        ' On success the request stream is disposed here; the error path above already disposed
        ' it.
        If oRequestStream IsNot Nothing Then
            Try
                oRequestStream.Dispose()
            Catch
            End Try
        End If

        ' The reply goes through the same key renaming as the list calls before it is
        ' deserialized.
        If oResponse IsNot Nothing Then
            oReadStream = New System.IO.StreamReader(oResponse.GetResponseStream())
            Dim sResponse As String = oReadStream.ReadToEnd()
            oReadStream.Dispose()

            Dim serializer2 As New System.Web.Script.Serialization.JavaScriptSerializer
            sResponse = sResponse.Replace("""class"":", """documentclass"":")
            sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
            sResponse = sResponse.Replace("""to"":", """sentto"":")
            serializer2.MaxJsonLength = 1000000000
            ' An empty body returns the result still in its initial error state.
            If String.IsNullOrEmpty(sResponse) Then
                Return oDocuments
            End If
            Dim oDocument As cIM2Document
            Try
                oDocument = Nothing
                ' Expects a JSON object whose "data" key holds one document. A missing key or a
                ' shape mismatch throws, is caught, and leaves the initial error state in place.
                oDocument = serializer2.Deserialize(Of Dictionary(Of String, cIM2Document))(sResponse)("data")
                If oDocument IsNot Nothing Then
                    oDocuments.data = New List(Of cIM2Document)
                    oDocuments.data.Add(oDocument)
                End If
            Catch ex As Exception
                Return oDocuments
            End Try


            ' After a successful parse, data holds exactly one item, so total_count becomes 1. A
            ' null "data" value would leave data unset.
            oDocuments.total_count = oDocuments.data.Count

            ' Success is signalled only when a document was added; this is the one place the
            ' initial error is cleared.
            If oDocuments.total_count > 0 Then
                oDocuments.ClearError()
            End If
        End If
        Return oDocuments
    End Function

    ''' <summary>
    ''' Filled by JavaScriptSerializer from the "data" array of a search reply, or set directly by
    ''' the functions above.
    ''' </summary>
    Public Property data As List(Of cIM2Document)
    ''' <summary>
    ''' Server-side total from the "total_count" key. After a local search or sort it is overwritten
    ''' with the local count.
    ''' </summary>
    Public Property total_count As Integer = 0

End Class
''' <summary>
''' Pairs the upload profile with the file bytes read from disk; UploadDocument writes the two into
''' separate multipart parts.
''' </summary>
Friend Class cIM2DocumentUpload
    Public Property profile As cIM2DocumentUploadProfile = Nothing
    Public Property file As Byte()
End Class
''' <summary>
''' Both members are created up front, so UploadDocument can fill doc_profile and add trustees
''' without null checks.
''' </summary>
Friend Class cIM2DocumentUploadProfile
    Public Property doc_profile As New cIM2DocumentUploadDocProfile
    Public Property user_trustees As New List(Of cIM2DocumentUploadTrustee)
End Class
''' <summary>
''' Orders by name, descending and case-insensitive through lower-casing.
''' </summary>
Friend Class cIM2DocumentComparenamedesc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(ByVal x As cIM2Document, ByVal y As cIM2Document) As Integer _
      Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare
        Dim sX, sY As String
        ' Null or empty names compare as an empty string, which is less than any non-empty name,
        ' so they sort last in this descending order.
        If String.IsNullOrEmpty(x.name) Then
            sX = String.Empty
        Else
            sX = x.name.ToLower
        End If
        If String.IsNullOrEmpty(y.name) Then
            sY = String.Empty
        Else
            sY = y.name.ToLower
        End If

        ' Reversed result signs give the descending order; the comparison uses the Visual Basic
        ' string operators with the default binary Option Compare.
        If sX < sY Then
            Return 1
        ElseIf sX > sY Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
''' <summary>
''' Orders by edit_date, oldest first; equal dates return 0, and List.Sort does not keep their prior
''' order.
''' </summary>
Friend Class cIM2DocumentCompareeditasc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(ByVal x As cIM2Document, ByVal y As cIM2Document) As Integer _
      Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        If x.edit_date < y.edit_date Then
            Return -1
        ElseIf x.edit_date > y.edit_date Then
            Return 1
        Else
            Return 0
        End If

    End Function
End Class
''' <summary>
''' Same comparison as cIM2DocumentCompareeditasc with the result signs swapped, so the newest
''' edit_date comes first.
''' </summary>
Friend Class cIM2DocumentCompareeditdesc
    Implements System.Collections.Generic.IComparer(Of cIM2Document)

    Public Function Compare(ByVal x As cIM2Document, ByVal y As cIM2Document) As Integer _
      Implements System.Collections.Generic.IComparer(Of cIM2Document).Compare

        If x.edit_date < y.edit_date Then
            Return 1
        ElseIf x.edit_date > y.edit_date Then
            Return -1
        Else
            Return 0
        End If

    End Function
End Class
