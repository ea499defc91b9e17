' Connects the application's matter and document-tracking database to a document management
' server, and keeps the connection settings in shared properties that every operation reads.
' Listing, fetching and checking out documents each open their own WorksiteAdapter connection, run
' one request and disconnect, so no connection lasts beyond a single call. StoreFile reads a
' tracked document's row, copies the file into a dated work folder, builds a profile from class
' and extension lookups, imports the file and records the response. IsRestAPI caches its decision
' from the server setting until ResetAPI clears it, and both the matter check and the connection
' status depend on that decision. Most failures are swallowed and reported as empty results rather
' than exceptions.
Imports System.IO
Imports System.Threading.Thread
Imports System.Xml
Public Class IManageHandler

    ''' <summary>
    ''' Master switch: while False, CheckImanageMatter reports success without querying, and
    ''' IsRestAPI settles on non-REST if it is first evaluated in this state.
    ''' </summary>
    Public Shared Property bImanageActive As Boolean = False
    Public Shared Property IManageServer As String = String.Empty
    ''' <summary>
    ''' Sent as the database on document searches and imports; GetIMDocument and CheckoutDocument do
    ''' not set a database on their inputs.
    ''' </summary>
    Public Shared Property IManageDatabase As String = String.Empty
    Public Shared Property IManageMapTo As String = String.Empty
    Private Shared msIManageUser As String = Nothing
    ''' <summary>
    ''' When this is empty, every connection calls Connect with the server alone and IManagePassword
    ''' is not passed. When it is set, Connect receives the server, this user and the password.
    ''' </summary>
    Public Shared Property IManageUser() As String
        Get
            Return msIManageUser
        End Get
        Set(ByVal value As String)
            msIManageUser = value
        End Set
    End Property
    Private Shared msIManagePassword As String = Nothing
    Public Shared Property IManagePassword() As String
        Get
            Return msIManagePassword
        End Get
        Set(ByVal value As String)
            msIManagePassword = value
        End Set
    End Property

    ''' <summary>
    ''' Tri-state cache for IsRestAPI: 0 means not yet decided, 1 means REST and 2 means not REST.
    ''' Only ResetAPI sets it back to 0.
    ''' </summary>
    Private Shared mnIsRESTAPI As Integer = 0
    Private Shared msDefaultIManageClass As String = Nothing
    ''' <summary>
    ''' Reads the IManageDefaultClass setting on first use and caches it; a missing, empty or
    ''' unreadable setting yields "LEGAL". The setter writes to configuration and to the cache and
    ''' also turns an empty value into "LEGAL", so the getter never returns an empty string.
    ''' </summary>
    Public Shared Property DefaultIManageClass() As String
        Get
            If msDefaultIManageClass IsNot Nothing Then
                Return msDefaultIManageClass
            End If
            Dim sIManageDefaultClass As String = String.Empty
            Try
                sIManageDefaultClass = Globals.GetConfigurationSetting("IManageDefaultClass")
            Catch
            End Try
            If String.IsNullOrEmpty(sIManageDefaultClass) Then
                msDefaultIManageClass = "LEGAL"
            Else
                msDefaultIManageClass = sIManageDefaultClass
            End If
            Return msDefaultIManageClass
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                value = "LEGAL"
            End If
            Globals.SetConfigurationSetting("IManageDefaultClass", value)
            msDefaultIManageClass = value
        End Set
    End Property

    Private Shared msDefaultIManageFolder As String = Nothing
    ''' <summary>
    ''' Uses the same lazy read-and-cache scheme as DefaultIManageClass, with the
    ''' IManageDefaultFolder setting and the fallback "Documents\Legal" for the getter and the
    ''' setter.
    ''' </summary>
    Public Shared Property DefaultIManageFolder() As String
        Get
            If msDefaultIManageFolder IsNot Nothing Then
                Return msDefaultIManageFolder
            End If
            Dim sIManageDefaultFolder As String = String.Empty
            Try
                sIManageDefaultFolder = Globals.GetConfigurationSetting("IManageDefaultFolder")
            Catch
            End Try
            If String.IsNullOrEmpty(sIManageDefaultFolder) Then
                msDefaultIManageFolder = "Documents\Legal"
            Else
                msDefaultIManageFolder = sIManageDefaultFolder
            End If
            Return msDefaultIManageFolder
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                value = "Documents\Legal"
            End If
            Globals.SetConfigurationSetting("IManageDefaultFolder", value)
            msDefaultIManageFolder = value
        End Set
    End Property


    Public Shared ReadOnly Property IsRestAPI As Boolean
        Get
            If mnIsRESTAPI = 1 Then
                Return True
            ElseIf mnIsRESTAPI = 2 Then
                Return False
            End If

            If bImanageActive = False Then
                mnIsRESTAPI = 2
                Return False
            End If

            If String.IsNullOrEmpty(IManageServer) = True Then
                mnIsRESTAPI = 2
                Return False
            End If

            If IManageServer.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                mnIsRESTAPI = 1
                Return True
            Else
                mnIsRESTAPI = 2
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' For non-REST setups this always reports True. For REST setups it reports True only while
    ''' CalvoTo.cIM2Login holds a current authentication.
    ''' </summary>
    Public Shared ReadOnly Property IManageConnected As Boolean
        Get
            If IsRestAPI = True Then
                If CalvoTo.cIM2Login.CurrentAuthentication IsNot Nothing Then
                    Return True
                End If
            Else
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Clears the cached REST decision so the next IsRestAPI read checks bImanageActive and
    ''' IManageServer again; call it after changing either of them.
    ''' </summary>
    Public Shared Sub ResetAPI()
        IManageHandler.mnIsRESTAPI = 0
    End Sub


    ''' <summary>
    ''' Looks up the matter's mapped workspace through the GetIManageMatterAndClientNumber
    ''' statement. It returns True when the first row has a non-empty IManageMatter and copies that
    ''' value into sIManageMatter. When the integration is inactive or not REST, it returns True and
    ''' leaves sIManageMatter untouched, so callers see those setups as always matched.
    ''' </summary>
    Public Shared Function CheckImanageMatter(ByVal sMatter As String, ByRef sIManageMatter As String) As Boolean

        If bImanageActive = False Then
            Return True
        End If

        If Not IsRestAPI Then
            Return True
        End If

        ' Cleared only on the REST path, so a lookup with no rows leaves the caller's variable
        ' empty and returns False.
        sIManageMatter = String.Empty

        Dim sSQL As String
        Dim ds As DataSet = Nothing
        Dim sClient As String = String.Empty
        Dim sFoundIManageMatter As String = String.Empty
        Dim sIManageMatterNumber As String = String.Empty
        ' A failure while building or running the query is swallowed and leaves ds as Nothing,
        ' which leads to the False result below.
        Try

            sSQL = ResCode.GetSQLStatement("GetIManageMatterAndClientNumber", sMatter)

            ds = DBCode.FillDataSetFromSQLStatement(sSQL)
        Catch
        End Try

        If ds IsNot Nothing Then
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Only the first row is read; any further rows are ignored.
                    sClient = ds.Tables(0).Rows(0)("IManageClient").ToString()
                    sIManageMatterNumber = ds.Tables(0).Rows(0)("IManageMatterNumber").ToString()
                    sFoundIManageMatter = ds.Tables(0).Rows(0)("IManageMatter").ToString()
                    sIManageMatter = sFoundIManageMatter
                End If
            End If
            ds.Dispose()
            ds = Nothing
        End If

        If String.IsNullOrEmpty(sFoundIManageMatter) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Shared Sub CheckSelectedWorkspace(ByVal sKeyhouseMatter As String, ByVal oWorkspace As CalvoTo.cIM2WorkSpace)

    End Sub

    ''' <summary>
    ''' Returns an XmlDocument whose root is always IMDocs, holding one Doc element for each
    ''' document found for the matter's client and matter IDs. A failure before the search completes
    ''' returns the bare root, so callers get an empty list instead of an exception.
    ''' </summary>
    Public Shared Function ListIMDocs(ByVal sMatter As String) As XmlDocument

        Dim sIMReference As String = String.Empty
        Dim oIMDocuments As New XmlDocument()
        Dim oElemRoot As XmlElement = oIMDocuments.CreateElement("IMDocs")
        oIMDocuments.AppendChild(oElemRoot)

        Try
            Dim sSQL As String
            ' The matter's stored reference is expected to look like <Client>.<Matter>, and only
            ' the first row's IMReference is used.
            sSQL = ResCode.GetSQLStatement("GetIManageMatterReference", sMatter)

            Dim ds As DataSet = DBCode.FillDataSetFromSQLStatement(sSQL)

            If ds.Tables.Count = 0 Then
                ds.Dispose()
                ds = Nothing
                Return oIMDocuments
            End If

            If ds.Tables(0).Rows.Count = 0 Then
                ds.Dispose()
                ds = Nothing
                Return oIMDocuments
            End If

            Dim thisRow As DataRow = ds.Tables(0).Rows(0)
            ' A DBNull IMReference makes CStr throw, and the Catch below turns that into an empty
            ' result.
            sIMReference = CStr(thisRow("IMReference"))
            thisRow = Nothing
            ds.Dispose()
            ds = Nothing
        Catch
            Return oIMDocuments
        End Try

        Dim sIMClientID As String = ""
        Dim sIMMatterID As String = ""

        ' An empty reference returns the bare root without opening any connection.
        If sIMReference = "" Then
            Return oIMDocuments
        Else
            ' The split happens at the first dot, so "1234.0056.A" gives client "1234" and matter
            ' "0056.A". With no dot, IndexOf returns -1 and Substring(0, -1) throws. The client
            ' then keeps the whole reference and the matter stays empty.
            sIMClientID = sIMReference
            Try
                sIMClientID = sIMReference.Substring(0, sIMReference.IndexOf("."))
                sIMMatterID = sIMReference.Substring(sIMReference.IndexOf(".") + 1)
            Catch ex As Exception
            End Try

            Dim oIMAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
            Try
                oIMAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
            Catch
            End Try
            If oIMAdapter Is Nothing Then
                Return oIMDocuments
            End If
            ' The 9999 row limits are set on the adapter after connecting and before the search
            ' runs.
            Try
                If String.IsNullOrEmpty(IManageUser) Then
                    oIMAdapter.Connect(IManageServer)
                Else
                    oIMAdapter.Connect(IManageServer, IManageUser, IManagePassword)
                End If
                oIMAdapter.MaxRowsForSearch = 9999
                oIMAdapter.MaxRowsNonSearch = 9999
            Catch
                oIMAdapter = Nothing
                Return oIMDocuments
            End Try


            Dim oDocs As PbsKeyhouseIntegration.Domain.Documents
            Dim oDoc As PbsKeyhouseIntegration.Domain.Document
            Dim nDocIndex As Integer

            Dim sDescription As String = ""
            Dim sDocDate As String = ""
            Dim sEmailFrom As String = ""
            Dim sEmailTo As String = ""
            Dim sEmailSent As String = ""


            Dim oSearch As PbsKeyhouseIntegration.Domain.SearchDocumentsByClientAndMatterInput
            Try
                oSearch = New PbsKeyhouseIntegration.Domain.SearchDocumentsByClientAndMatterInput()
                oSearch.Database = IManageDatabase
                oSearch.MatterId = sIMMatterID
                oSearch.ClientId = sIMClientID
            Catch ex As Exception
                oSearch = Nothing
                Try
                    oIMAdapter.Disconnect()
                Catch exDisc As Exception
                End Try
                oIMAdapter = Nothing
                Return oIMDocuments
            End Try
            Try

                oDocs = oIMAdapter.SearchDocumentsByClientAndMatter(oSearch)
            Catch ex As Exception
                oSearch = Nothing
                Try
                    oIMAdapter.Disconnect()
                Catch exDisc As Exception
                End Try
                oIMAdapter = Nothing
                Return oIMDocuments
            End Try

            oSearch = Nothing

            ' The adapter is disconnected before the loop, and the collection returned by the
            ' search is then read with no open connection.
            Try
                oIMAdapter.Disconnect()
            Catch
            End Try
            oIMAdapter = Nothing

            ' Each document is handled in its own Try, so one bad entry is skipped without
            ' stopping the rest. A failure after the Doc element has been appended leaves that
            ' element with only the attributes set up to that point.
            For nDocIndex = 0 To oDocs.Count - 1
                Try
                    oDoc = oDocs(nDocIndex)
                    sDescription = ""

                    sEmailFrom = ""
                    sEmailTo = ""
                    sEmailSent = ""
                    sDocDate = ""

                    Try
                        sDescription = oDoc.Description.ToString()
                    Catch
                    End Try
                    Try
                        ' The pattern yyyyMMdd HH:mm:ss gives a fixed-width string that sorts in
                        ' date order as plain text. If formatting fails, no DocumentDate attribute
                        ' is written.
                        sDocDate = Format(oDoc.FileModifyDate, "yyyyMMdd HH:mm:ss")
                    Catch
                    End Try
                    Try
                        sEmailFrom = ""
                        sEmailTo = ""
                        sEmailSent = ""

                        ' E-mail fields are filled only when TypeId is MIME and ClassId is E-MAIL,
                        ' ignoring case. Other documents still get EmailFrom and EmailTo
                        ' attributes, but these are empty.
                        If oDoc.TypeId.ToString().ToUpper() = "MIME" AndAlso oDoc.ClassId.ToString().ToUpper() = "E-MAIL" Then
                            sEmailFrom = oDoc.Custom13.ToString()
                            If Not String.IsNullOrEmpty(oDoc.Custom14.ToString()) Then
                                sEmailTo = oDoc.Custom14.ToString()
                            Else
                                sEmailTo = ""
                            End If

                            If String.IsNullOrEmpty(sEmailTo) Then
                                sEmailTo = ""
                            End If
                            ' Recipients join Custom14 and Custom15 with "; ", so "A" and "B" give
                            ' "A; B". An empty Custom14 leaves Custom15 on its own, with no
                            ' leading separator.
                            Try
                                If Not String.IsNullOrEmpty(oDoc.Custom15) Then
                                    If sEmailTo <> "" Then
                                        sEmailTo = sEmailTo & "; "
                                    End If
                                    sEmailTo = sEmailTo & oDoc.Custom15
                                End If
                            Catch
                            End Try

                            Try
                                sEmailSent = Format(oDoc.Custom21.Value, "yyyyMMdd HH:mm:ss")
                            Catch
                            End Try

                            ' A blank sender or recipient list on an e-mail is shown as
                            ' "[undisclosed]" rather than left empty.
                            If sEmailFrom.Trim = "" Then
                                sEmailFrom = "[undisclosed]"
                            End If
                            If sEmailTo.Trim = "" Then
                                sEmailTo = "[undisclosed]"
                            End If
                        End If

                    Catch
                    End Try

                    ' DocId, Description, ClassId (upper-cased), TypeId, EmailFrom and EmailTo are
                    ' written in that order. EmailSent and DocumentDate are added only when a
                    ' value was produced above.
                    Dim oElemDoc As XmlElement = oIMDocuments.CreateElement("Doc")
                    oElemRoot.AppendChild(oElemDoc)
                    Dim oAttr As XmlAttribute = oIMDocuments.CreateAttribute("DocId")
                    oAttr.Value = oDoc.Id.ToString()
                    oElemDoc.Attributes.Append(oAttr)
                    oAttr = oIMDocuments.CreateAttribute("Description")
                    oAttr.Value = sDescription
                    oElemDoc.Attributes.Append(oAttr)
                    oAttr = oIMDocuments.CreateAttribute("ClassId")
                    oAttr.Value = oDoc.ClassId.ToString().ToUpper()
                    oElemDoc.Attributes.Append(oAttr)
                    oAttr = oIMDocuments.CreateAttribute("TypeId")
                    oAttr.Value = oDoc.TypeId
                    oElemDoc.Attributes.Append(oAttr)
                    oAttr = oIMDocuments.CreateAttribute("EmailFrom")
                    oAttr.Value = sEmailFrom
                    oElemDoc.Attributes.Append(oAttr)
                    oAttr = oIMDocuments.CreateAttribute("EmailTo")
                    oAttr.Value = sEmailTo
                    oElemDoc.Attributes.Append(oAttr)
                    If sEmailSent <> "" Then
                        oAttr = oIMDocuments.CreateAttribute("EmailSent")
                        oAttr.Value = sEmailSent
                        oElemDoc.Attributes.Append(oAttr)
                    End If
                    If sDocDate <> "" Then
                        oAttr = oIMDocuments.CreateAttribute("DocumentDate")
                        oAttr.Value = sDocDate
                        oElemDoc.Attributes.Append(oAttr)
                    End If
                Catch
                End Try
            Next

        End If
        Return oIMDocuments
    End Function
    ''' <summary>
    ''' Copies the latest version of a document to sToPath and returns the local file path reported
    ''' by the adapter. It returns "" when the ID is empty or "n/a", or when any step fails.
    ''' </summary>
    Public Shared Function GetIMDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String
        Dim sDocPath As String = ""
        If String.IsNullOrEmpty(sIMDocID) Then
            Return ""
        End If

        ' The value "n/a" is treated as meaning there is no document, exactly like an empty ID.
        If sIMDocID = "n/a" Then
            Return ""
        End If
        Dim oIMAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Dim oCopyInput As PbsKeyhouseIntegration.Domain.GetCopyInput

        Try
            oIMAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch ex As Exception
            Return ""
        End Try
        If oIMAdapter Is Nothing Then
            Return ""
        End If
        Try
            If String.IsNullOrEmpty(IManageUser) Then
                oIMAdapter.Connect(IManageServer)
            Else
                oIMAdapter.Connect(IManageServer, IManageUser, IManagePassword)
            End If
        Catch ex As Exception
            oIMAdapter = Nothing
            Return ""
        End Try

        Try
            oCopyInput = New PbsKeyhouseIntegration.Domain.GetCopyInput
        Catch ex As Exception
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try

        Try
            oCopyInput.DocumentId = sIMDocID
            oCopyInput.LatestVersion = True
            oCopyInput.Path = sToPath
        Catch ex As Exception
            oCopyInput = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try

        ' If the first copy throws, one retry goes into a new subfolder of sToPath named by a GUID
        ' without hyphens, which is 32 hex characters. If the retry also fails, sDocPath stays
        ' empty.
        Try
            sDocPath = oIMAdapter.GetCopy(oCopyInput).FilePath
        Catch exEx As Exception
            Try
                sToPath = sToPath & "\" & Guid.NewGuid.ToString.Replace("-", "")
                If Not Directory.Exists(sToPath) Then
                    Directory.CreateDirectory(sToPath)
                End If
                oCopyInput.Path = sToPath
                sDocPath = oIMAdapter.GetCopy(oCopyInput).FilePath
            Catch
            End Try
        End Try

        oCopyInput = Nothing
        ' The adapter is disconnected whether or not a copy was obtained, and errors from
        ' disconnecting are ignored here.
        Try
            oIMAdapter.Disconnect()
        Catch ex As Exception
        End Try
        oIMAdapter = Nothing
        Return sDocPath
    End Function

    ''' <summary>
    ''' Checks out the latest version of the document with IntegratedCheckout set and returns the
    ''' FilePath of the checkout output. It returns "" when the ID is empty or "n/a", or when
    ''' creating, connecting or checking out throws; each failure path disconnects first where a
    ''' connection exists.
    ''' </summary>
    Public Shared Function CheckoutDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String

        If String.IsNullOrEmpty(sIMDocID) Then
            Return ""
        End If

        If sIMDocID = "n/a" Then
            Return ""
        End If
        Dim oIMAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Dim oCheckOutInput As PbsKeyhouseIntegration.Domain.CheckOutDocumentInput
        Dim oCheckOutOutput As PbsKeyhouseIntegration.Domain.CheckOutDocumentOutput
        Dim sDocPath As String

        Try
            oIMAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch ex As Exception
            Return ""
        End Try
        If oIMAdapter Is Nothing Then
            Return ""
        End If
        Try
            If String.IsNullOrEmpty(IManageUser) Then
                oIMAdapter.Connect(IManageServer)
            Else
                oIMAdapter.Connect(IManageServer, IManageUser, IManagePassword)
            End If
        Catch ex As Exception
            oIMAdapter = Nothing
            Return ""
        End Try

        Try
            oCheckOutInput = New PbsKeyhouseIntegration.Domain.CheckOutDocumentInput
        Catch ex As Exception
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try


        Try
            oCheckOutInput.DocumentId = sIMDocID
            oCheckOutInput.IntegratedCheckout = True
            oCheckOutInput.LatestVersion = True
        Catch ex As Exception
            oCheckOutInput = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try
        Try

            oCheckOutOutput = oIMAdapter.CheckOutDocument(oCheckOutInput)
        Catch ex As Exception
            oCheckOutOutput = Nothing
            oCheckOutInput = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try

        sDocPath = oCheckOutOutput.FilePath
        oCheckOutOutput = Nothing
        oCheckOutInput = Nothing
        oIMAdapter.Disconnect()
        oIMAdapter = Nothing
        Return sDocPath
    End Function

    ''' <summary>
    ''' Imports a tracked file into the document server and returns the response from the import, or
    ''' returns the existing ID when the tracked row already has one. The IMGetDocInfo row supplies
    ''' the path, matter, description, class and location. The file is copied to a work folder,
    ''' profiled and imported, and a non-empty response is recorded with StoreIMTrackRef. An empty
    ''' track reference, a missing file, a matter without a dot or an empty DOCCLASS each return "".
    ''' </summary>
    Public Shared Function StoreFile(ByVal sTrackReference As String) As String

        Dim sClientMatter As String
        Dim sIManageClass As String = ""
        Dim sIManageLocation As String = ""
        Dim sDocument As String = ""
        Dim sDocClass As String = ""
        Dim sDocFilePath As String = ""
        Dim sIMDocID As String = ""
        Dim oDRTrackDoc As DataRow = Nothing
        Dim oDS As DataSet = Nothing
        Dim sTempFolder As String = ""

        ' The work folder is created first, even when the call later returns early. If creation
        ' fails, sTempFolder stays empty.
        Try
            sTempFolder = CreateATempFolder()
        Catch
        End Try

        sIMDocID = ""
        sIManageClass = IManageHandler.DefaultIManageClass
        sIManageLocation = IManageHandler.DefaultIManageFolder
        sDocFilePath = ""
        sClientMatter = ""
        sIMDocID = ""
        sDocument = ""
        sDocClass = ""
        sIManageClass = ""
        sIManageLocation = ""

        If sTrackReference <> "" Then
            Try
                Dim sSQL As String = ""
                oDS = Nothing
                oDRTrackDoc = Nothing
                Try
                    ' Only the first row is used. A missing row leaves oDRTrackDoc as Nothing and
                    ' every field at its empty default, which ends in the "" returns below.
                    sSQL = ResCode.GetSQLStatement("IMGetDocInfo", sTrackReference)
                    oDS = DBCode.FillDataSetFromSQLStatement(sSQL)

                    oDRTrackDoc = oDS.Tables(0).Rows(0)
                Catch
                End Try
                Try
                    If Not oDRTrackDoc Is Nothing Then
                        sSQL = "Reading FilePath"
                        sDocFilePath = oDRTrackDoc("FilePath").ToString()
                        sSQL = "Reading IMatter"
                        sClientMatter = oDRTrackDoc("IMatter").ToString()
                        sSQL = "Reading IMDocID"
                        sIMDocID = oDRTrackDoc("IMDocID").ToString()
                        sSQL = "Reading Document"
                        sDocument = oDRTrackDoc("Document").ToString()
                        sSQL = "Reading DOCCLASS"
                        sDocClass = oDRTrackDoc("DOCCLASS").ToString()
                        sSQL = "Reading IMClass"
                        sIManageClass = oDRTrackDoc("IMCLASS").ToString()
                        ' An empty IMCLASS or IMLOCATION falls back to the configured defaults,
                        ' and those defaults fall back in turn to "LEGAL" and "Documents\Legal".
                        If sIManageClass = "" Then sIManageClass = IManageHandler.DefaultIManageClass
                        sSQL = "Reading IMLOCATION"
                        sIManageLocation = oDRTrackDoc("IMLOCATION").ToString()
                        If sIManageLocation = "" Then sIManageLocation = IManageHandler.DefaultIManageFolder

                        oDRTrackDoc = Nothing
                    End If
                Catch
                End Try
                Try
                    If oDS IsNot Nothing Then
                        oDS.Dispose()
                        oDS = Nothing
                    End If
                Catch
                End Try
                Dim bFileExists As Boolean = False

                If Not String.IsNullOrEmpty(sDocFilePath) Then
                    Try
                        bFileExists = File.Exists(sDocFilePath)
                    Catch
                    End Try
                End If

                ' A missing or empty FilePath, or a path that File.Exists does not find, ends the
                ' call with "" before any server connection is made.
                If bFileExists = False Then
                    Return ""
                End If
            Catch ex As Exception
                If oDRTrackDoc IsNot Nothing Then
                    oDRTrackDoc = Nothing
                End If

                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If

                Return ""
            End Try


        End If
        ' When the row already carries an IMDocID, that ID is returned without copying or
        ' importing anything.
        If sIMDocID <> "" Then
            Return sIMDocID
        End If

        If sDocFilePath = "" Then
            Return ""
        End If

        If String.IsNullOrEmpty(sClientMatter) Then
            Return ""
        End If

        ' The sClientMatter can either be in the following format:
        ' <Client>.<Matter> or <WorkspaceID>
        ' If it does not have a "." in it then it is not going to work
        If sClientMatter.IndexOf(".") < 0 Then
            'bad client matter number
            Return String.Empty
        End If

        If sDocClass = "" Then
            Return ""
        End If

        ' Paths without a backslash skip the copy, and the original path is imported directly.
        ' Otherwise the file is copied into the work folder under its own name, overwriting any
        ' earlier copy, and that copy is the file that gets imported.
        If (sDocFilePath.LastIndexOf("\") >= 0) Then
            Dim nFailedCopies As Integer

            nFailedCopies = 0
            ' Only a failed copy advances nFailedCopies. Each failure waits 500 ms, so ten failures take about
            ' five seconds before the existence check below decides the result.
            While nFailedCopies < 10
                Try
                    System.IO.File.Copy(sDocFilePath, sTempFolder & "\" & sDocFilePath.Substring((sDocFilePath.LastIndexOf("\") + 1)), True)
                    If System.IO.File.Exists(sTempFolder & "\" & sDocFilePath.Substring((sDocFilePath.LastIndexOf("\") + 1))) Then
                        Exit While
                    End If
                Catch ex As Exception
                    nFailedCopies = nFailedCopies + 1
                    Sleep(500)
                End Try
            End While
            ' After the loop, only the copy's existence decides the outcome: if it is absent the
            ' call returns "", and if it is present sDocFilePath switches to the copy.
            If Not System.IO.File.Exists(sTempFolder & "\" & sDocFilePath.Substring(sDocFilePath.LastIndexOf("\") + 1)) Then
                Return ""
            Else
                sDocFilePath = sTempFolder & "\" & sDocFilePath.Substring(sDocFilePath.LastIndexOf("\") + 1)
            End If
        End If

        Dim sThisDescription As String
        Dim sThisAuthor As String
        Dim sThisExtension As String
        Dim sIMMatterID As String
        Dim sIMClientID As String
        sThisDescription = sDocument

        ' With no Document text, the description is the file name without its last extension:
        ' "C:\work\Report.final.docx" becomes "C:\work\Report.final" and then "Report.final". A
        ' path with no dot makes Substring(0, -1) throw, so the whole path is used before the
        ' folder part is trimmed.
        If sThisDescription = "" Then
            Try
                sThisDescription = sDocFilePath.Substring(0, sDocFilePath.LastIndexOf("."))
            Catch
                sThisDescription = sDocFilePath
            End Try
            Try
                sThisDescription = sThisDescription.Substring(sThisDescription.LastIndexOf("\") + 1)
            Catch
            End Try
        End If
        ' Class resolution: a class folder whose IManageClass equals the tracked IMCLASS keeps
        ' that class. Otherwise a class reference with an empty EvlavelClass supplies it, and if
        ' several match, the last one listed wins. Otherwise the class is "DOC".
        sDocClass = sIManageClass
        Dim bFoundClass As Boolean
        bFoundClass = False


        Dim coClassFolder As cIManageClassFolder
        Dim coClassReference As cIManageClassReference

        For Each coClassFolder In cIManageClassFolder.ListIManageClassFolders()
            If coClassFolder.IManageClass = sDocClass Then
                bFoundClass = True
                Exit For
            End If
        Next
        If bFoundClass = False Then
            For Each coClassReference In cIManageClassReference.ListIManageClassReferences()
                If coClassReference.EvlavelClass = String.Empty Then
                    sDocClass = coClassReference.IManageClass
                    bFoundClass = True
                End If
            Next
        End If
        If bFoundClass = False Then
            sDocClass = "DOC"
        End If

        ' Author and Operator are both set to the Windows user name of the running process.
        sThisAuthor = System.Environment.UserName

        Try
            ' Takes the text after the last dot and lower-cases it, so "Memo.DOCX" gives "docx". A
            ' path with no dot yields the whole path in lower case.
            sThisExtension = sDocFilePath.Substring(sDocFilePath.LastIndexOf(".") + 1).ToLower()
        Catch
            sThisExtension = ""
        End Try
        Dim sThisProfileType As String

        sThisProfileType = ""
        sThisProfileType = CStr(SetProfileType(sThisExtension))
        ' Client and matter are split at the last dot here, while ListIMDocs splits at the first,
        ' so "1234.56.78" gives client "1234.56" and matter "78". The dot check above guarantees
        ' that LastIndexOf is never -1 at this point.
        Try
            sIMMatterID = sClientMatter.Substring(sClientMatter.LastIndexOf(".") + 1)
        Catch
            sIMMatterID = ""
        End Try
        Try
            sIMClientID = sClientMatter.Substring(0, sClientMatter.LastIndexOf("."))
        Catch
            sIMClientID = sClientMatter
        End Try

        Dim oIMAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
        Dim oProfile As PbsKeyhouseIntegration.Domain.ProfileDataItems
        Dim oImportInput As PbsKeyhouseIntegration.Domain.ImportDocumentInput
        Dim sImportResponse As String

        Try
            oIMAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
        Catch
        End Try
        If oIMAdapter Is Nothing Then
            Return ""
        End If
        Try
            If String.IsNullOrEmpty(IManageUser) Then
                oIMAdapter.Connect(IManageServer)
            Else
                oIMAdapter.Connect(IManageServer, IManageUser, IManagePassword)
            End If
        Catch
            oIMAdapter = Nothing
            Return ""
        End Try
        oProfile = Nothing
        Try
            oProfile = New PbsKeyhouseIntegration.Domain.ProfileDataItems
        Catch
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try
        If oProfile Is Nothing Then
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End If

        ' Type, ClassId, Author and Operator are added in one Try, and Description plus Custom4
        ' (client) and Custom5 (matter) in the next. A failure in either Try disconnects and
        ' returns "".
        Try
            oProfile.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Type, sThisProfileType)
            oProfile.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.ClassId, sDocClass)
            oProfile.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Author, sThisAuthor)
            oProfile.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.[Operator], sThisAuthor)
        Catch
            oProfile = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try

        Try
            oProfile.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Description, sThisDescription)
            oProfile.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Custom4, sIMClientID)
            oProfile.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Custom5, sIMMatterID)
        Catch
            oProfile = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try

        oImportInput = Nothing
        Try
            oImportInput = New PbsKeyhouseIntegration.Domain.ImportDocumentInput
        Catch
            oProfile = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try
        If oImportInput Is Nothing Then
            oProfile = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End If
        Try
            ' DestinationFolderPath takes the tracked IMLOCATION or the default folder, and the
            ' target database is IManageDatabase.
            oImportInput.DatabaseName = IManageDatabase
            oImportInput.FilePath = sDocFilePath
            oImportInput.ProfileAttributes = oProfile
            oImportInput.DestinationFolderPath = sIManageLocation
        Catch
            oImportInput = Nothing
            oProfile = Nothing
            oIMAdapter.Disconnect()
            oIMAdapter = Nothing
            Return ""
        End Try
        sImportResponse = ""
        ' The first import runs without a dialog. An exception or an empty response leads to a
        ' second attempt with ShowFileSaveDialog on and WindowHandle 0. If that second attempt
        ' throws, the call disconnects and returns "".
        Try
            sImportResponse = oIMAdapter.ImportDocument(oImportInput)
        Catch
        End Try

        If sImportResponse = "" Then
            oImportInput.ShowFileSaveDialog = True
            oImportInput.WindowHandle = 0
            Try
                sImportResponse = oIMAdapter.ImportDocument(oImportInput)
            Catch EX As Exception
                sImportResponse = "Import failed." & EX.ToString() & ": " & EX.Message
                oImportInput = Nothing
                oProfile = Nothing
                oIMAdapter.Disconnect()
                oIMAdapter = Nothing
                Return ""
            End Try
        End If

        oImportInput = Nothing
        oProfile = Nothing
        oIMAdapter.Disconnect()
        oIMAdapter = Nothing

        ' A second empty response ends the call with "", and nothing is written to the database.
        If sImportResponse = "" Then
            Return ""
        End If

        ' The response string is recorded against the track reference through the StoreIMTrackRef
        ' statement. Database errors here are not caught and reach the caller.
        If sTrackReference <> "" Then
            Dim sSQL As String
            sSQL = ResCode.GetSQLStatement("StoreIMTrackRef", sTrackReference, sImportResponse)
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        End If

        Return sImportResponse
    End Function

    ''' <summary>
    ''' Maps a lower-case extension to a profile type name, for example "docx" to "WORDX" and "msg"
    ''' to "MIME". Unlisted or upper-case extensions return "". The function has no declared return
    ''' type, so it returns Object, and the caller applies CStr.
    ''' </summary>
    Private Shared Function SetProfileType(ByVal sExtension As String)

        SetProfileType = ""
        Select Case sExtension
            Case "doc", "rtf"
                SetProfileType = "WORD"
            Case "docx"
                SetProfileType = "WORDX"
            Case "dot", "dotx"
                SetProfileType = "WORDXT"
            Case "txt"
                SetProfileType = "ANSI"
            Case "pdf"
                SetProfileType = "ACROBAT"
            Case "gif"
                SetProfileType = "GIF"
            Case "xls", "csv"
                SetProfileType = "EXCEL"
            Case "xlsx"
                SetProfileType = "EXCELX"
            Case "html", "htm"
                SetProfileType = "HTML"
            Case "ppt"
                SetProfileType = "PPT"
            Case "pptx"
                SetProfileType = "PPTX"
            Case "jpg", "jpeg"
                SetProfileType = "JPEG"
            Case "pub"
                SetProfileType = "PUB"
            Case "vsd"
                SetProfileType = "VISIO"
            Case "tif", "tiff"
                SetProfileType = "TIFF"
            Case "bmp"
                SetProfileType = "BMP"
            Case "xml"
                SetProfileType = "XML"
            Case "wmf"
                SetProfileType = "WMF"
            Case "msg"
                SetProfileType = "MIME"
            Case "png"
                SetProfileType = "PNG"
        End Select

    End Function

    ''' <summary>
    ''' Builds the folder %TEMP%\IMHandlerWrk\&lt;yyyyMMdd&gt;\&lt;HHmmss&gt; and returns its path;
    ''' a call at 14:05:09 gives a leaf named 140509. Calls within the same second share one folder.
    ''' Path.GetTempPath ends with a separator, so names are appended directly. If anything inside
    ''' the Try fails, the temp path itself is returned.
    ''' </summary>
    Private Shared Function CreateATempFolder() As String

        Dim sDirName As String
        Dim sDir As String
        Dim sDirs() As String
        Dim sFolder As String
        Dim sTime As String

        CreateATempFolder = ""

        sFolder = DateTime.Today.ToString("yyyyMMdd")
        sTime = DateTime.Now.ToString("HHmmss")

        If Not Directory.Exists(Path.GetTempPath() & "IMHandlerWrk") Then
            Directory.CreateDirectory(Path.GetTempPath() & "IMHandlerWrk")
        End If

        Try
            ' Every immediate subfolder whose name is not today's yyyyMMdd is deleted with its
            ' contents, so copies from earlier days are removed on each call. Failures to delete a
            ' folder are ignored.
            If Directory.GetDirectories(Path.GetTempPath() & "IMHandlerWrk").Length > 0 Then
                sDirs = Directory.GetDirectories(Path.GetTempPath() & "IMHandlerWrk")
                For Each sDir In sDirs
                    sDirName = sDir.Substring(sDir.LastIndexOf("\") + 1)
                    If sDirName <> sFolder Then
                        Try
                            If Directory.Exists(sDir) Then
                                Directory.Delete(sDir, True)
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If

            If Not Directory.Exists(Path.GetTempPath() & "IMHandlerWrk\" & sFolder) Then
                Directory.CreateDirectory(Path.GetTempPath() & "IMHandlerWrk\" & sFolder)
            End If
            If Not Directory.Exists(Path.GetTempPath() & "IMHandlerWrk\" & sFolder & "\" & sTime) Then
                Directory.CreateDirectory(Path.GetTempPath() & "IMHandlerWrk\" & sFolder & "\" & sTime)
            End If
            CreateATempFolder = Path.GetTempPath() & "IMHandlerWrk\" & sFolder & "\" & sTime
        Catch ex As Exception
        End Try
        If CreateATempFolder = "" Then
            CreateATempFolder = Path.GetTempPath()
        End If

    End Function

End Class
