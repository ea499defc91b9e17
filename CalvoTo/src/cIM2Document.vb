' Models one document record from the service and adds the per-document behaviour that a file list
' needs. Image picks a list icon from the file extension and caches it in a shared dictionary.
' Search tests a document against the shared SearchValue text. Download fetches the file content
' with the current authentication token, saves it into SessionTempFolder and raises the shared
' LaunchDocument event with the saved path. The comparer classes order documents
' case-insensitively by wstype, id or name, in ascending or descending order.
Imports System.Net
Imports System.IO
Imports System.Web.Script.Serialization

Public Class cIM2Document

    Property id As String
    Property name As String
    Property edit_date As Date
    Property author As String
    Property author_description As String
    Property documentclass As String
    Property comment As String
    Property content_type As String
    Property conversation_id As String
    Property conversation_name As String
    Property create_date As Date
    Property custom1 As String
    Property custom13 As String
    Property custom14 As String
    Property custom1_description As String
    Property custom2 As String
    Property custom22 As String
    Property custom29 As String
    Property custom29_description As String
    Property custom2_description As String
    Property custom30 As String
    Property custom30_description As String
    Property custom4 As String
    Property custom4_description As String
    Property database As String
    Property default_security As String
    Property document_number As Integer
    Property edit_profile_date As Date
    Property [extension] As String
    Property file_create_date As Date
    Property file_edit_date As Date
    Property from As String
    Property has_attachment As Boolean
    Property in_use As Boolean
    Property is_checked_out As Boolean
    Property is_hipaa As Boolean
    Property iwl As String
    Property last_user As String
    Property documentoperator As String
    Property operator_description As String
    Property received_date As Date
    Property size As Integer
    Property subject As String
    Property sentto As String
    Property type As String
    Property version As Integer
    Property wstype As String

    ''' <summary>
    ''' The filter text used by Search is Shared, so setting it changes the filter for every
    ''' document at once; null or empty means every document matches.
    ''' </summary>
    Public Shared SearchValue As String

    ''' <summary>
    ''' Maps an upper-cased extension to its icon. It is Shared, so each resource image is looked up
    ''' once per extension for the whole application, not once per document.
    ''' </summary>
    Private Shared mcolImages As Dictionary(Of String, System.Windows.Media.ImageSource)
    ''' <summary>
    ''' An extension is upper-cased before lookup, so "pdf" and "PDF" share one cache entry. For
    ''' example, "docx" becomes "DOCX", hits the document case, and later documents with "Docx"
    ''' reuse that cached icon.
    ''' </summary>
    ReadOnly Property Image As System.Windows.Media.ImageSource
        Get
            Dim sExtention As String
            ' A null or empty extension becomes the key String.Empty. It falls through to Case
            ' Else and is cached as the unknown icon.
            If Not String.IsNullOrEmpty([extension]) Then
                sExtention = [extension].ToUpper
            Else
                sExtention = String.Empty
            End If
            ' The dictionary is created lazily on the first Image read from any instance.
            If mcolImages Is Nothing Then
                mcolImages = New Dictionary(Of String, System.Windows.Media.ImageSource)
            End If
            ' After the first miss for an extension, every later read returns the cached
            ' ImageSource without touching ResourceImages.
            If mcolImages.ContainsKey(sExtention) Then
                Return mcolImages.Item(sExtention)
            Else
                Dim iImage As System.Windows.Media.ImageSource
                ' Each branch casts the resource to a WPF Image control and takes its Source, so
                ' the resource entry must be an Image or DirectCast throws InvalidCastException.
                Select Case sExtention
                    Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                        iImage = DirectCast(ResourceImages("LISTICONAUDIO"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
                        iImage = DirectCast(ResourceImages("LISTICONMULTIMEDIA"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF", "EMZ"
                        iImage = DirectCast(ResourceImages("LISTICONIMAGE"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                        iImage = DirectCast(ResourceImages("LISTICONDOCUMENT"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "HTML", "HTM", "XML"
                        iImage = DirectCast(ResourceImages("LISTICONWEBPAGE"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "XLS", "XLSX", "CSV", "ODS"
                        iImage = DirectCast(ResourceImages("LISTICONSPREADSHEET"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "PDF"
                        iImage = DirectCast(ResourceImages("LISTICONPDF"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "MSG", "EML", "OFT"
                        iImage = DirectCast(ResourceImages("LISTICONEMAIL"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "XPS"
                        iImage = DirectCast(ResourceImages("LISTICONXPS"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "PPT", "PPTX", "ODP"
                        iImage = DirectCast(ResourceImages("LISTICONPRESENTATION"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    Case "EVTX"
                        iImage = DirectCast(ResourceImages("LISTICONNOTE"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                    ' Extensions not listed above are still cached, each under its own key, so
                    ' every distinct unknown extension adds one entry.
                    Case Else
                        iImage = DirectCast(ResourceImages("LISTICONUNKNOWN"), System.Windows.Controls.Image).Source
                        mcolImages.Add(sExtention, iImage)
                        Return iImage

                End Select

            End If

        End Get
    End Property

    ''' <summary>
    ''' Its signature matches Predicate(Of cIM2Document), so it can filter a collection directly. It
    ''' returns True on the first field that contains SearchValue as a substring, ignoring case
    ''' under the current culture. For example, SearchValue "inv" matches a name of "Invoice.docx".
    ''' </summary>
    Public Shared Function Search(oDocument As cIM2Document) As Boolean
        If String.IsNullOrEmpty(SearchValue) Then
            Return True
        End If

        ' Fields that are null or empty are skipped, so a document with no name can still match on
        ' id, comment, subject or one of the four description fields.
        With oDocument
            If Not String.IsNullOrEmpty(.name) Then
                If .name.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(.id) Then
                If .id.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(.comment) Then
                If .comment.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(.subject) Then
                If .subject.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(.custom1_description) Then
                If .custom1_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(.custom2_description) Then
                If .custom2_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(.custom29_description) Then
                If .custom29_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If Not String.IsNullOrEmpty(.custom30_description) Then
                If .custom30_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
        End With
        ' Reached only when none of the eight fields contains the search text.
        Return False

    End Function


    ''' <summary>
    ''' Shared, so one handler receives launches for every document. The handler gets the saved
    ''' temporary file path and the window that asked for the download.
    ''' </summary>
    Public Shared Event LaunchDocument(sFile As String, oOwner As Windows.Window)

    Private Shared Sub RaiseLaunchDocument(sFile As String, oOwner As Windows.Window)
        RaiseEvent LaunchDocument(sFile, oOwner)
    End Sub

    ''' <summary>
    ''' The outcome reaches callers only through the LaunchDocument event. The function returns
    ''' String.Empty whenever it completes, whether or not a file was saved.
    ''' </summary>
    Public Function Download(oOwner As Windows.Window) As String
        Dim oRequest As HttpWebRequest
        Dim oResponse As HttpWebResponse = Nothing

        Download = Nothing

        Try

            Dim iStream As IO.Stream
            Dim ioStreamResponse As IO.MemoryStream

            ' The document id is inserted into the path as it stands. For example, id "42" gives
            ' BaseURL & "/documents/42/download".
            Dim sEndPoint As String = cIM2Login.CurrentAuthentication.BaseURL & "/documents/" & id & "/download"
            oRequest = WebRequest.Create(sEndPoint)
            oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            oRequest.Method = "GET"


            ' A failed request leaves oResponse as Nothing, so the block below is skipped and no
            ' event is raised.
            Try
                oResponse = oRequest.GetResponse
            Catch ex As Exception

            End Try

            If Not oResponse Is Nothing Then

                'Process Response
                iStream = oResponse.GetResponseStream()
                ioStreamResponse = New IO.MemoryStream

                ' The current tick count gives a distinct name for each download. Path.GetFileName
                ' keeps only the last segment of the extension, so a value containing directory
                ' separators cannot move the file out of SessionTempFolder.
                Dim sFileName As String = IO.Path.Combine(SessionTempFolder, DateTime.Now.Ticks.ToString & "." & IO.Path.GetFileName([extension]))

                'write the stream in blocks of 4096 bytes
                Dim bBuffer(4095) As Byte
                ' Stream.Read may return fewer bytes than asked for and returns 0 only at the end
                ' of the stream. The loop therefore writes exactly nBytesRead bytes each pass and
                ' stops when a read returns 0.
                Dim nBytesRead As Integer = iStream.Read(bBuffer, 0, 4096)
                Do While nBytesRead > 0
                    ioStreamResponse.Write(bBuffer, 0, nBytesRead)
                    nBytesRead = iStream.Read(bBuffer, 0, 4096)
                Loop
                iStream.Close()
                iStream.Dispose()

                ' The whole file is held in memory and written in one call before the event fires,
                ' so the handler always sees a complete file.
                IO.File.WriteAllBytes(sFileName, ioStreamResponse.ToArray)
                ioStreamResponse.Close()
                ioStreamResponse.Dispose()
                ' Raised before the Finally block closes the response, so the handler runs while
                ' the connection is still held.
                RaiseLaunchDocument(sFileName, oOwner)
            End If
        Catch ex As Exception

        Finally
            ' Closing the response also closes its stream and frees the connection.
            If oResponse IsNot Nothing Then oResponse.Close()
        End Try

        ' The initial Nothing is always overwritten here, so callers cannot tell success from
        ' failure by the return value.
        Download = String.Empty
    End Function
End Class

''' <summary>
''' Orders by lower-cased wstype. When extension is non-empty, the lower-cased type is appended to
''' the key, so documents with equal wstype are then ordered by type.
''' </summary>
Friend Class cIM2DocumentComparewstypeasc
    Implements IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements IComparer(Of cIM2Document).Compare
        Dim sx As String
        If String.IsNullOrEmpty(x.wstype) Then
            sx = String.Empty
        Else
            sx = x.wstype.ToLower
        End If
        If Not String.IsNullOrEmpty(x.extension) Then
            sx = sx & LCase(x.type)
        End If
        Dim sy As String
        If String.IsNullOrEmpty(y.wstype) Then
            sy = String.Empty
        Else
            sy = y.wstype.ToLower
        End If
        If Not String.IsNullOrEmpty(y.extension) Then
            sy = sy & LCase(y.type)
        End If
        ' The VB string operators < and > follow the project's Option Compare setting.
        ' Lower-casing both keys first makes letter case irrelevant to the order.
        If sx < sy Then
            Return -1
        ElseIf sx > sy Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class

''' <summary>
''' Uses the same key as the ascending wstype comparer, with the results of the comparison swapped.
''' </summary>
Friend Class cIM2DocumentComparewstypedesc
    Implements IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements IComparer(Of cIM2Document).Compare
        Dim sx As String
        If String.IsNullOrEmpty(x.wstype) Then
            sx = String.Empty
        Else
            sx = x.wstype.ToLower
        End If
        If Not String.IsNullOrEmpty(x.extension) Then
            sx = sx & LCase(x.type)
        End If
        Dim sy As String
        If String.IsNullOrEmpty(y.wstype) Then
            sy = String.Empty
        Else
            sy = y.wstype.ToLower
        End If
        If Not String.IsNullOrEmpty(y.extension) Then
            sy = sy & LCase(y.type)
        End If
        ' The return values are the reverse of the ascending comparer, so larger keys sort first.
        If sx < sy Then
            Return 1
        ElseIf sx > sy Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class

''' <summary>
''' Null or empty ids become String.Empty, so they sort before any non-empty id when ascending. Ids
''' are compared as text, not as numbers, so "10" sorts before "9".
''' </summary>
Friend Class cIM2DocumentCompareidasc
    Implements IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements IComparer(Of cIM2Document).Compare
        Dim sx As String
        If String.IsNullOrEmpty(x.id) Then
            sx = String.Empty
        Else
            sx = x.id.ToLower
        End If
        Dim sy As String
        If String.IsNullOrEmpty(y.id) Then
            sy = String.Empty
        Else
            sy = y.id.ToLower
        End If
        If sx < sy Then
            Return -1
        ElseIf sx > sy Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class

''' <summary>
''' The same key as cIM2DocumentCompareidasc, with the result reversed, so documents with empty ids
''' sort last.
''' </summary>
Friend Class cIM2DocumentCompareiddesc
    Implements IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements IComparer(Of cIM2Document).Compare
        Dim sx As String
        If String.IsNullOrEmpty(x.id) Then
            sx = String.Empty
        Else
            sx = x.id.ToLower
        End If
        Dim sy As String
        If String.IsNullOrEmpty(y.id) Then
            sy = String.Empty
        Else
            sy = y.id.ToLower
        End If
        If sx < sy Then
            Return 1
        ElseIf sx > sy Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class

''' <summary>
''' Null or empty names become String.Empty and sort first. For example, "", "alpha.doc" and
''' "Beta.doc" come out in that order whatever their capitalisation.
''' </summary>
Friend Class cIM2DocumentComparenameasc
    Implements IComparer(Of cIM2Document)

    Public Function Compare(x As cIM2Document, y As cIM2Document) As Integer Implements IComparer(Of cIM2Document).Compare
        Dim sx As String
        If String.IsNullOrEmpty(x.name) Then
            sx = String.Empty
        Else
            sx = x.name.ToLower
        End If
        Dim sy As String
        If String.IsNullOrEmpty(y.name) Then
            sy = String.Empty
        Else
            sy = y.name.ToLower
        End If
        If sx < sy Then
            Return -1
        ElseIf sx > sy Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
