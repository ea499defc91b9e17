''' <summary>
''' Keeps a matter's folders on remote file-sharing servers in step with the local document system,
''' and caches logon state for each doc folder ID. SynchronizeFolderShares works in two phases.
''' First it visits every server that has a matter mapping, finds or creates the root, client and
''' matter folders, and saves their IDs. Then it walks the matter's shared folders: new or newer
''' remote files come in as documents or versions, and newer or unlinked local documents go up. Both
''' phases call CheckFileSharingLogons, which fills the two shared dictionaries; FileSharingLoggedIn
''' reads them. An Exit Sub in the first phase ends the method before the second phase runs.
''' </summary>
Public Class FileSharingGlobals
#Region "Variables"
    ''' <summary>
    ''' For each doc folder ID, whether CheckFileSharingLogons has already settled the logon state.
    ''' An entry set back to False makes the next call run the lookup again.
    ''' </summary>
    Private Shared moFileSharingLogonsChecked As New Generic.Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' For each doc folder ID, the logon result. An ID with no logons of its own copies the value
    ''' held for ID 0.
    ''' </summary>
    Private Shared moFileSharingLoggedIn As New Generic.Dictionary(Of Integer, Boolean)

    Private Shared mbFileSharingEnabledChecked As Boolean = False
    ''' <summary>
    ''' Set from the result of a checked folder. Once it is True, any folder found not logged in
    ''' keeps its checked flag False, so that folder is rechecked on every call.
    ''' </summary>
    Private Shared mbFileSharingEnabled As Boolean = False

#End Region

#Region "Methods"



    ''' <summary>
    ''' The client name and code build the client folder name, such as "Acme (C01)". The matter code
    ''' and description build the matter folder name, such as "M100 - Lease". Lookups compare both
    ''' sides after MakeFilePathEvenSafer.
    ''' </summary>
    Public Shared Sub SynchronizeFolderShares(ByVal sMatterCode As String, ByVal sMatterDescription As String, ByVal sClientCode As String, ByVal sClientName As String)
        If Application.mbDebugMode Then
            WriteEventLogEntry("Entered SynchronizeFolderShares. Matter: " & sMatterCode & " - " & sMatterDescription, EventLogEntryType.Information)
        End If

        ' Both dictionaries are keyed by server ID, so each server's client mapping is found with
        ' the same key as its matter mapping. A server that has only a client mapping is never
        ' visited.
        Dim oFSMaps As Generic.Dictionary(Of Integer, FileShareMatterMapping) = FileShareMatterMapping.GetFileShareMatterMappings(sMatterCode)
        Dim oFCMaps As Generic.Dictionary(Of Integer, FileShareClientMapping) = FileShareClientMapping.GetFileShareClientMappings(sClientCode)

        For Each nServerId As Integer In oFSMaps.Keys
            Dim sServerName As String
            Dim oFSM As FileShareMatterMapping
            Dim oFSS As KHFileShare.FileShare
            Dim oKHFS As KHFileShare.iKHShare
            Dim oFCM As FileShareClientMapping
            Dim oFSRF As FileShareRootFolder

            oFSM = oFSMaps.Item(nServerId)
            ' A server with no client mapping still gets its matter folder, but no client folder
            ' ID can be saved for it.
            If oFCMaps.ContainsKey(nServerId) Then
                oFCM = oFCMaps.Item(nServerId)
            Else
                oFCM = Nothing
            End If

            sServerName = oFSM.ServerName
            oFSRF = FileShareRootFolder.GetFileShareServer(nServerId)
            If Not oFSRF Is Nothing Then
                ' Runs before FileSharingLoggedIn below, so the logon state for this root's doc
                ' folder is settled and cached first.
                CheckFileSharingLogons(oFSRF.ServerDocFolderID)

                ' The connection is looked up by server name, not by ID. If none is registered,
                ' oKHFS stays Nothing, the root folder cannot be fetched below, and the method
                ' exits at the privilege check.
                If KHFileShare.FileShareHandler.FileShares.ContainsKey(sServerName) Then
                    oFSS = KHFileShare.FileShareHandler.FileShares.Item(sServerName)
                    oKHFS = oFSS.FileShareConnection
                Else
                    oFSS = Nothing
                    oKHFS = Nothing
                End If

                ' A server whose doc folder is not logged in is passed over with no log entry.
                If FileSharingLoggedIn(oFSRF.ServerDocFolderID) Then
                    'make sure root folder exists
                    If String.IsNullOrEmpty(oFSRF.ServerFolderID) AndAlso oKHFS IsNot Nothing Then
                        Dim sRootFolderName As String
                        sRootFolderName = GetConfigurationSetting("FileSharingRootFolderName")
                        ' A missing setting gets a default name, which is written back so later
                        ' runs read the same value.
                        If String.IsNullOrEmpty(sRootFolderName) Then
                            sRootFolderName = "Evlavel"
                            SetConfigurationSetting("FileSharingRootFolderName", sRootFolderName)
                        End If
                        ' Searches only the top level of the sharing root, by exact unsanitised
                        ' name. There is no Exit For, so if several children match, the ID saved
                        ' last belongs to the last match.
                        For Each oFolder As KHFileShare.iKHShareFolder In oKHFS.SharingRootFolder.KHChildFolders
                            If oFolder.KHFolderName = sRootFolderName Then
                                oFSRF.ServerFolderID = oFolder.KHFolderId
                                oFSRF.SaveRootFolder()
                            End If
                        Next
                    End If

                    'check current matter server folder
                    If Not String.IsNullOrEmpty(oFSM.ServerFolderID) Then
                        Dim oKHFolder As KHFileShare.iKHShareFolder = Nothing
                        ' GetFolder failures are swallowed, so an unreachable folder and a deleted
                        ' folder both clear the stored ID. Either way the lookup below runs again.
                        Try
                            If oKHFS IsNot Nothing Then
                                oKHFolder = oKHFS.GetFolder(oFSM.ServerFolderID)
                            End If
                        Catch
                        End Try
                        If oKHFolder Is Nothing Then
                            'matter folder doesn't exist anymore, remove the serverfolderid
                            oFSM.ServerFolderID = String.Empty
                        End If
                    End If

                    ' Runs only when the matter has no usable folder ID, either because it was
                    ' never set or because it was just cleared above.
                    If String.IsNullOrEmpty(oFSM.ServerFolderID) Then
                        'check if folder exists
                        Dim oMatterFolder As KHFileShare.iKHShareFolder = Nothing
                        Dim oRootFolder As KHFileShare.iKHShareFolder = Nothing
                        Dim oClientFolder As KHFileShare.iKHShareFolder = Nothing
                        Try
                            If oKHFS IsNot Nothing Then
                                oRootFolder = oKHFS.GetFolder(oFSRF.ServerFolderID)
                            End If
                        Catch
                        End Try

                        ' This Exit Sub ends the whole method, so the remaining servers and every
                        ' shared folder of the matter are left unsynchronised.
                        If oRootFolder Is Nothing Then
                            WriteEventLogEntry("File Sharing: Insufficient Privileges to get Root Folder for " & oFSRF.ServerName & "(" & oFSRF.ServerID.ToString & ")", EventLogEntryType.Error)
                            Exit Sub
                        Else
                            If oFCM IsNot Nothing Then
                                ' A stored client folder ID is used as it is. This GetFolder call
                                ' has no Try, so an exception from it goes straight to the caller.
                                If Not String.IsNullOrEmpty(oFCM.ServerFolderID) Then
                                    oClientFolder = oKHFS.GetFolder(oFCM.ServerFolderID)
                                Else
                                    For Each oFolder As KHFileShare.iKHShareFolder In oRootFolder.KHChildFolders
                                        ' Example: client "Acme" with code "C01" matches a child
                                        ' named "Acme (C01)". The first match is stored in the
                                        ' client mapping and saved.
                                        If MakeFilePathEvenSafer(oFolder.KHFolderName) = MakeFilePathEvenSafer(sClientName) & " (" & MakeFilePathEvenSafer(sClientCode) & ")" Then
                                            oClientFolder = oFolder
                                            oFCM.ServerFolderID = oClientFolder.KHFolderId
                                            oFCM.Save()
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            ' The matter folder is looked for among the root's children, not
                            ' inside the client folder. A non-empty ServerCollabMatter on the root
                            ' record replaces the "Code - Description" name. For example, matter
                            ' "M100" described as "Lease" looks for "M100 - Lease".
                            For Each oFolder As KHFileShare.iKHShareFolder In oRootFolder.KHChildFolders
                                If Not String.IsNullOrEmpty(oFSRF.ServerCollabMatter) Then
                                    If MakeFilePathEvenSafer(oFolder.KHFolderName) = MakeFilePathEvenSafer(oFSRF.ServerCollabMatter) Then
                                        oMatterFolder = oFolder
                                        Exit For
                                    End If
                                Else
                                    If MakeFilePathEvenSafer(oFolder.KHFolderName) = MakeFilePathEvenSafer(sMatterCode & " - " & sMatterDescription) Then
                                        oMatterFolder = oFolder
                                        Exit For
                                    End If
                                End If
                            Next
                        End If


                        ' A client folder is created only when neither folder was found, so
                        ' finding an existing matter folder never leads to creating a client
                        ' folder. The folder name is also passed as the third CreateFolder
                        ' argument.
                        If oMatterFolder Is Nothing AndAlso oClientFolder Is Nothing Then
                            'create client folder
                            oClientFolder = oKHFS.CreateFolder(oFSRF.ServerFolderID, MakeFilePathEvenSafer(sClientName) & " (" & MakeFilePathEvenSafer(sClientCode) & ")", MakeFilePathEvenSafer(sClientName) & " (" & MakeFilePathEvenSafer(sClientCode) & ")")
                            ' If creation returns Nothing, the stored client ID is tried instead.
                            ' With no client mapping, the null access is caught and oClientFolder
                            ' stays Nothing.
                            If oClientFolder Is Nothing Then
                                Try
                                    oClientFolder = oKHFS.GetFolder(oFCM.ServerFolderID)
                                Catch
                                End Try
                            End If
                            ' The client mapping is saved even when no folder was obtained; in
                            ' that case it keeps its previous ID.
                            If oFCM IsNot Nothing Then
                                If oClientFolder IsNot Nothing Then oFCM.ServerFolderID = oClientFolder.KHFolderId
                                oFCM.Save()
                            End If
                        End If

                        'create matter folder
                        If oMatterFolder Is Nothing Then
                            ' The matter folder is created directly under the root folder, with
                            ' the same text as its name and third argument. The "Code -
                            ' Description" form here is passed without MakeFilePathEvenSafer.
                            If Not String.IsNullOrEmpty(oFSRF.ServerCollabMatter) Then
                                oMatterFolder = oKHFS.CreateFolder(oFSRF.ServerFolderID, oFSRF.ServerCollabMatter, oFSRF.ServerCollabMatter)
                            Else
                                oMatterFolder = oKHFS.CreateFolder(oFSRF.ServerFolderID, sMatterCode & " - " & sMatterDescription, sMatterCode & " - " & sMatterDescription)
                            End If
                        End If

                        ' A returned folder with an empty ID leaves the mapping unsaved, so the
                        ' empty-ID checks that follow can still end the method.
                        If Not oMatterFolder Is Nothing Then
                            If Not String.IsNullOrEmpty(oMatterFolder.KHFolderId) Then
                                oFSM.ServerFolderID = oMatterFolder.KHFolderId
                                oFSM.Save()
                            End If
                        ElseIf String.IsNullOrEmpty(oFSM.ServerFolderID) AndAlso oFSRF.ServerDocFolderID <> 0 Then
                            WriteEventLogEntry("File Sharing: Insufficient Privileges to get Doc Folder for " & oFSRF.ServerName & "(" & oFSRF.ServerID.ToString & ")", EventLogEntryType.Error)
                            Exit Sub
                        End If
                    End If

                    ' Last check for this server. An empty matter folder ID ends the whole method
                    ' only when the root has a non-zero doc folder ID; when it is 0, processing
                    ' moves on to the next server.
                    If String.IsNullOrEmpty(oFSM.ServerFolderID) AndAlso oFSRF.ServerDocFolderID <> 0 Then
                        WriteEventLogEntry("Unable to Update Server " & oFSRF.ServerName & "(" & oFSRF.ServerID.ToString & ")", EventLogEntryType.Error)
                        Exit Sub
                    End If
                End If
            ElseIf Application.mbDebugMode Then
                ' Reached when there is no root folder record for the server ID. The message is
                ' logged only in debug mode.
                WriteEventLogEntry("FSS is nothing: " & oFSM.ServerName & " (" & nServerId.ToString & ")", EventLogEntryType.Information)
            End If
        Next

        ' Second phase: each matter folder record marked shared is matched file by file against
        ' its remote folder. It runs only if the first phase did not exit early.
        Dim oFSMatterFolders As Generic.List(Of FileShareMatterFolder) = FileShareMatterFolder.GetFileShareMatterFolders(sMatterCode)
        For Each oFSMF As FileShareMatterFolder In oFSMatterFolders
            If oFSMF.IsShared Then
                Dim oFSRF As FileShareRootFolder = FileShareRootFolder.GetFileShareServer(oFSMF.ServerID)
                If oFSRF Is Nothing Then Continue For
                Dim sServerName As String = oFSRF.ServerName
                Dim sSiteID As String = oFSRF.SiteID

                ' Caches the logon state for this root's doc folder before any remote calls are
                ' made for it.
                CheckFileSharingLogons(oFSRF.ServerDocFolderID)

                'First Check if Folder Share is actually shared
                Dim oFSS As KHFileShare.FileShare
                Dim oKHFS As KHFileShare.iKHShare
                Dim oKHFolder As KHFileShare.iKHShareFolder

                ' A folder whose server has no root folder record, or is not registered in
                ' FileShares, is skipped.
                If Not KHFileShare.FileShareHandler.FileShares.ContainsKey(sServerName) Then Continue For
                ' The connection comes from the same name-keyed registry used in the first phase.
                oFSS = KHFileShare.FileShareHandler.FileShares.Item(sServerName)
                oKHFS = oFSS.FileShareConnection

                oKHFolder = Nothing
                'check folder if it's still shared
                If Not String.IsNullOrEmpty(oFSMF.ServerFolderID) Then
                    Try
                        oKHFolder = oKHFS.GetFolder(oFSMF.ServerFolderID)
                    Catch
                    End Try
                    ' A stored ID that no longer resolves, including when GetFolder throws, marks
                    ' the folder unshared before recovery is tried.
                    If oKHFolder Is Nothing Then
                        'folder must not be shared
                        oFSMF.IsShared = False
                        'check folder to see if its been renamed
                        Try
                            ' Recovery first calls CreateFolder under the server folder from this
                            ' server's matter mapping, using the folder record's name. If that
                            ' returns Nothing or throws, the matter folder's children are searched
                            ' by sanitised name instead.
                            oKHFolder = oKHFS.CreateFolder(oFSMaps.Item(oFSMF.ServerID).ServerFolderID, oFSMF.FolderName, sMatterCode & " - " & sMatterDescription)
                        Catch
                        End Try
                        If oKHFolder Is Nothing Then
                            For Each oFolder As KHFileShare.iKHShareFolder In oKHFS.GetFolder(oFSMaps.Item(oFSMF.ServerID).ServerFolderID).KHChildFolders
                                If MakeFilePathEvenSafer(oFolder.KHFolderName) = MakeFilePathEvenSafer(oFSMF.FolderName) Then
                                    oKHFolder = oFolder
                                    Exit For
                                End If
                            Next
                        End If
                        ' Finding a folder restores the shared flag and replaces the stored ID.
                        ' Otherwise IsShared stays False and the folder is skipped below.
                        If Not oKHFolder Is Nothing Then
                            oFSMF.IsShared = True
                            oFSMF.ServerFolderID = oKHFolder.KHFolderId
                        End If

                        Dim oFSFolderMapping As FileShareFolderMapping = Nothing
                        Try
                            ' Any failure here, such as no entry for this server in the returned
                            ' collection, leaves the mapping Nothing and nothing is saved. If no
                            ' folder was recovered, the mapping is saved with the record's old ID.
                            oFSFolderMapping = FileShareFolderMapping.GetFileShareFolderMappings(oFSMF.DocFolderID).Item(oFSMF.ServerID)
                        Catch
                        End Try
                        If Not oFSFolderMapping Is Nothing Then
                            oFSFolderMapping.ServerFolderID = oFSMF.ServerFolderID
                            oFSFolderMapping.Save()
                        End If
                    End If
                End If

                ' A shared folder with no server folder ID has no folder to read and is skipped.
                If oFSMF.IsShared AndAlso oKHFolder IsNot Nothing Then
                    'start synching
                    Dim oKHFiles As Generic.List(Of KHFileShare.iKHShareFile)

                    Dim oFileShareDocs As Generic.List(Of FileShareDocument)
                    Dim oFSD As FileShareDocument
                    Dim bExists As Boolean
                    Dim oExistingDoc As DocumentListItem

                    ' Called before the per-file lookups of each shared folder, and again after a
                    ' document is added below, so that a newly copied document can be found.
                    FileShareExistingDocs.Reset()
                    'for each server
                    'check each file for changes
                    For Each oKHFile As KHFileShare.iKHShareFile In oKHFolder.KHFiles
                        'get file sharing doc
                        oFileShareDocs = FileShareDocument.GetFileShareDocuments(oKHFile, oFSMF.ServerID, oFSMF.DocFolderID)
                        ' A remote file counts as known when at least one link record ties it to
                        ' this server and doc folder. Only the first record is used.
                        bExists = False
                        oExistingDoc = Nothing

                        If Not oFileShareDocs Is Nothing AndAlso oFileShareDocs.Count > 0 Then
                            ' If the linked local document is gone, the link record is deleted but
                            ' bExists stays True. The branch below then deletes the remote file as
                            ' well.
                            oExistingDoc = FileShareExistingDocs.GetDocument(oFileShareDocs(0).DocFolderID, oFileShareDocs(0).TrackReference, sMatterCode)
                            If oExistingDoc Is Nothing Then
                                oFileShareDocs(0).Delete()
                            End If
                            bExists = True
                        End If

                        ' Unlinked remote file: decide whether it is new, was deleted locally, or
                        ' already exists as a document.
                        If Not bExists Then
                            'check if file was deleted, but entry left in DB
                            Dim bFileDeleted As Boolean = False
                            Dim nDocID As Integer = 0
                            Dim sSql As String
                            ' For a root with a non-zero doc folder ID, both database checks are
                            ' skipped, so every unlinked file is treated as new and imported.
                            If oFSRF.ServerDocFolderID <> 0 Then
                                bFileDeleted = False
                                nDocID = 0
                            Else
                                Try
                                    ' Both queries match on the remote file name. A failed query
                                    ' or an unconvertible result leaves bFileDeleted False and
                                    ' nDocID 0, which leads to import rather than deletion.
                                    sSql = GetSQLStatement("WasFileDeleted", oKHFile.KHFileName)
                                    bFileDeleted = CBool(ExecuteScalarFromSQLStatement(sSql))
                                Catch
                                End Try

                                If Not bFileDeleted Then
                                    'check if file already in system
                                    Try
                                        sSql = GetSQLStatement("IsFileInSystem", oKHFile.KHFileName)
                                        nDocID = ExecuteScalarFromSQLStatement(sSql)
                                    Catch
                                    End Try
                                End If
                            End If

                            If nDocID = 0 Then
                                'if documentid is 0, insert file and document into system
                                If Not bFileDeleted Then
                                    'get file if allowed
                                    Dim nActionID As Integer = 0
                                    Dim bGetFile As Boolean = True
                                    ' KHDownload reports whether the file was fetched;
                                    ' KHDownloadedTo is read only if it was.
                                    bGetFile = oKHFile.KHDownload
                                    Dim oFileInfo As System.IO.FileInfo = Nothing
                                    Try
                                        If bGetFile Then
                                            oFileInfo = New IO.FileInfo(oKHFile.KHDownloadedTo)
                                        End If
                                    Catch
                                    End Try

                                    If Not oFileInfo Is Nothing AndAlso oFileInfo.Exists Then
                                        ' The downloaded copy takes the remote modification time
                                        ' as both its creation time and its write time before
                                        ' import.
                                        IO.File.SetCreationTime(oKHFile.KHDownloadedTo, oKHFile.KHModificationDate)
                                        IO.File.SetLastWriteTime(oKHFile.KHDownloadedTo, oKHFile.KHModificationDate)
                                    End If

                                    'Add doc to system
                                    If bGetFile Then
                                        Dim arrFilePaths() As String = {oKHFile.KHDownloadedTo}
                                        ' The downloaded file is passed to CopyDocuments as a
                                        ' single-file drop and filed in the matter with document
                                        ' type "GEN". A positive return value is the action ID
                                        ' used to find the new attachment.
                                        Dim oDO As New Windows.DataObject(Windows.DataFormats.FileDrop, arrFilePaths)
                                        Dim sDocType As String = "GEN"
                                        nActionID = DocumentListItem.CopyDocuments(String.Empty, oDO, sMatterCode, DocumentListItem.GoToWhere.Stay, sDocType)
                                    End If

                                    If nActionID > 0 Then
                                        'update creation date
                                        Dim dt As DataTable = Nothing
                                        sSql = GetSQLStatement("CASEDIARYFetchAttachments", nActionID.ToString)
                                        Dim nTrackReference As Integer = 0
                                        Try
                                            dt = FillDataSetFromSQLStatement(sSql).Tables(0)
                                        Catch
                                        End Try

                                        ' Only the first attachment row is used. With no row, the
                                        ' track reference stays 0 and is still saved in the link
                                        ' record.
                                        If Not dt Is Nothing AndAlso Not dt.Rows Is Nothing AndAlso dt.Rows.Count > 0 Then
                                            nTrackReference = CInt(dt.Rows(0)("TRACKREFERENCE"))

                                            Try
                                                ' The imported copy also gets the remote
                                                ' modification time, so the next run sees less than
                                                ' 2 seconds' difference and treats neither side as
                                                ' newer.
                                                IO.File.SetCreationTime(CStr(dt.Rows(0)("FILEPATH")), oKHFile.KHModificationDate)
                                            Catch
                                            End Try
                                            Try
                                                IO.File.SetLastWriteTime(CStr(dt.Rows(0)("FILEPATH")), oKHFile.KHModificationDate)
                                            Catch
                                            End Try
                                        End If
                                        Try
                                            ' If the attachment query failed, dt is still Nothing
                                            ' and the Dispose exception is caught.
                                            dt.Dispose()
                                        Catch
                                        End Try

                                        dt = Nothing

                                        'Add to FileShareDocs
                                        oFSD = New FileShareDocument
                                        ' Links the remote file ID to this doc folder, its server
                                        ' folder, the server and the new track reference.
                                        oFSD.DocumentID = oKHFile.KHFileId
                                        oFSD.DocFolderID = oFSMF.DocFolderID
                                        oFSD.ServerFolderID = oFSMF.ServerFolderID
                                        oFSD.ServerID = oFSMF.ServerID
                                        oFSD.TrackReference = nTrackReference
                                        oFSD.Save()

                                        ' Builds <copydocstofolders><copy trackreference="42"
                                        ' tofolder="7"/></copydocstofolders> from the track
                                        ' reference and doc folder ID. CopyDocsToDocFolder then
                                        ' places the new document in this shared doc folder.
                                        Dim oXMLDoc As New Xml.XmlDocument
                                        Dim oRootElement As Xml.XmlElement = oXMLDoc.CreateElement("copydocstofolders")
                                        oXMLDoc.AppendChild(oRootElement)

                                        Dim oDocElement As Xml.XmlElement = oXMLDoc.CreateElement("copy")
                                        oRootElement.AppendChild(oDocElement)

                                        Dim oAttribute As Xml.XmlAttribute

                                        oAttribute = oXMLDoc.CreateAttribute("trackreference")
                                        oAttribute.Value = nTrackReference.ToString

                                        oDocElement.Attributes.SetNamedItem(oAttribute)

                                        oAttribute = oXMLDoc.CreateAttribute("tofolder")
                                        oAttribute.Value = oFSMF.DocFolderID.ToString
                                        oDocElement.Attributes.SetNamedItem(oAttribute)

                                        sSql = GetSQLStatement("CopyDocsToDocFolder", oXMLDoc.OuterXml)
                                        ExecuteNonQueryFromSQLStatement(sSql)

                                        oExistingDoc = Nothing
                                        Try
                                            ' Reset again so the lookup can see the document just
                                            ' copied in. A failed lookup leaves oExistingDoc
                                            ' Nothing and skips the rename.
                                            FileShareExistingDocs.Reset()
                                            oExistingDoc = FileShareExistingDocs.GetDocument(oFSMF.DocFolderID, nTrackReference, sMatterCode)
                                        Catch
                                        End Try
                                        If Not oExistingDoc Is Nothing Then
                                            If oFSRF.ServerDocFolderID = 0 Then
                                                ' The remote name becomes the sanitised document
                                                ' name, an underscore, the track reference and the
                                                ' local extension, for example "Lease_42.docx". This
                                                ' is the form the matching after the file loop looks
                                                ' for.
                                                oKHFile.KHRename(MakeFilePathEvenSafer(oExistingDoc.DocumentName) & "_" & nTrackReference.ToString & IO.Path.GetExtension(oExistingDoc.FilePath))
                                            End If
                                        End If
                                    End If
                                Else
                                    'delete file from server
                                    oKHFile.KHDelete()
                                End If
                            Else 'documentid exists
                                'check if file is in db
                                oFSD = New FileShareDocument
                                ' The file already exists as a document, so only a link record is
                                ' written. Its server folder ID is the remote parent ID and its
                                ' track reference is the document ID that was found.
                                oFSD.DocFolderID = oFSMF.DocFolderID
                                oFSD.DocumentID = oKHFile.KHFileId
                                oFSD.ServerFolderID = oKHFile.KHParentId
                                oFSD.TrackReference = nDocID
                                oFSD.ServerID = oFSMF.ServerID
                                oFSD.Save()
                            End If
                        Else 'Doc Exists in System
                            If oExistingDoc Is Nothing Then
                                'delete file from server
                                oKHFile.KHDelete()
                            Else
                                ' Times are compared using the local file's write time. A missing
                                ' local file reports the default FileInfo time, which is older
                                ' than any remote date, so the pull branch runs and then finds no
                                ' local file to replace.
                                Dim oLocalFile As IO.FileInfo = New IO.FileInfo(oExistingDoc.FilePath)

                                ' Differences under 2 seconds count as equal. Local 10:00:00
                                ' against remote 10:00:01 changes nothing; against remote 10:05:00
                                ' the remote file is pulled in; a local time 2 or more seconds
                                ' newer pushes the local file up.
                                If Math.Abs(DateDiff(DateInterval.Second, oLocalFile.LastWriteTime, oKHFile.KHModificationDate)) >= 2 Then
                                    If oLocalFile.LastWriteTime < oKHFile.KHModificationDate Then
                                        'change file in db
                                        Dim oDs As DataSet = Nothing
                                        ' Pull: a new version row is created first, its file path
                                        ' receives the current local content, and then the local
                                        ' file is overwritten with the remote download.
                                        Dim bUpdatedFile As Boolean = False
                                        Dim nDocumentVersionID As Integer = 0
                                        Try
                                            Dim sNotes As String = "File was updated from File Sharing"
                                            sNotes = sNotes & (vbNewLine & vbNewLine & "File Sharing Server: " & oFSRF.ServerName)
                                            sNotes = sNotes & (vbNewLine & "Updated By: " & oKHFile.KHCreator)
                                            sNotes = sNotes & (vbNewLine & "Updated On: " & oKHFile.KHModificationDate.ToLongDateString & " " & oKHFile.KHModificationDate.ToLongTimeString)
                                            ' The version belongs to the first link record's track
                                            ' reference; its notes record the server, the remote
                                            ' creator and the remote modification time.
                                            Dim sSql As String = GetSQLStatement("GetNextDocumentVersion", oFileShareDocs(0).TrackReference.ToString, sNotes)
                                            oDs = FillDataSetFromSQLStatement(sSql)
                                        Catch ex As Exception
                                            WriteEventLogError("FileSharingGlobals.SynchronizeFolderShares - Get Next Document Version", ex)
                                        End Try
                                        If Not oDs Is Nothing Then
                                            If Not oDs.Tables Is Nothing AndAlso oDs.Tables.Count > 0 Then
                                                If Not oDs.Tables(0).Rows Is Nothing AndAlso oDs.Tables(0).Rows.Count > 0 Then
                                                    Dim sFilePath As String = String.Empty
                                                    Try
                                                        nDocumentVersionID = oDs.Tables(0).Rows(0)("id")
                                                        sFilePath = oDs.Tables(0).Rows(0)("FilePath")
                                                    Catch
                                                    End Try
                                                    If oLocalFile.Exists Then
                                                        'copy file
                                                        Try
                                                            If IO.File.Exists(sFilePath) Then
                                                                ' The old content goes to the version path before
                                                                ' the local file is replaced, so the previous
                                                                ' revision is kept.
                                                                DeleteFileHard(sFilePath)
                                                            End If
                                                            IO.File.Copy(oExistingDoc.FilePath, sFilePath, True)

                                                            ' The file is downloaded only when no download path
                                                            ' is set yet; a download failure is ignored here and
                                                            ' then leaves the local file untouched.
                                                            If String.IsNullOrEmpty(oKHFile.KHDownloadedTo) Then
                                                                Try
                                                                    oKHFile.KHDownload()
                                                                Catch
                                                                End Try
                                                            End If

                                                            If Not String.IsNullOrEmpty(oKHFile.KHDownloadedTo) Then
                                                                'copy sharing file to file path
                                                                If IO.File.Exists(oKHFile.KHDownloadedTo) AndAlso IO.File.Exists(oExistingDoc.FilePath) Then
                                                                    ' The local file is deleted only when both the
                                                                    ' download and the local file exist; the Copy call
                                                                    ' then writes the remote content over the local
                                                                    ' path.
                                                                    DeleteFileHard(oExistingDoc.FilePath)
                                                                End If

                                                                IO.File.Copy(oKHFile.KHDownloadedTo, oExistingDoc.FilePath, True)
                                                                ' Both times are stamped with the remote
                                                                ' modification date, so the 2-second check treats
                                                                ' the two sides as equal on the next run.
                                                                IO.File.SetCreationTime(oExistingDoc.FilePath, oKHFile.KHModificationDate)
                                                                IO.File.SetLastWriteTime(oExistingDoc.FilePath, oKHFile.KHModificationDate)
                                                                bUpdatedFile = True
                                                            End If
                                                        Catch
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                            ' If any step failed, the new version row is deleted
                                            ' again. On success, the versioning date is set with
                                            ' the "ADM" code to the remote time, formatted as
                                            ' yyyy-MM-dd HH:mm:ss.
                                            If Not bUpdatedFile Then
                                                'delete version history
                                                If nDocumentVersionID > 0 Then
                                                    Dim sSql As String = GetSQLStatement("DeleteDocumentVersion", nDocumentVersionID.ToString)
                                                    ExecuteNonQueryFromSQLStatement(sSql)
                                                End If
                                            Else
                                                'update admin date
                                                Dim sSql As String = GetSQLStatement("SetDocVersioningDate", oExistingDoc.TrackReference.ToString, "ADM", oKHFile.KHModificationDate.ToString("yyyy-MM-dd HH:mm:ss"))
                                                ExecuteNonQueryFromSQLStatement(sSql)
                                            End If

                                            Try
                                                oDs.Dispose()
                                            Catch
                                            End Try
                                            oDs = Nothing
                                        End If
                                    Else 'If oExistingDoc.LastWriteTime < oKHFile.KHModificationDate
                                        oKHFiles = Nothing
                                        ' The upload is tried once more if the server does not
                                        ' return the same file ID as the existing remote file.
                                        ' Exit While ends it early when the copy is refused or
                                        ' UploadFile returns Nothing.
                                        Dim nUploads As Integer = 0
                                        While oKHFiles Is Nothing AndAlso nUploads < 2
                                            nUploads += 1
                                            Dim bCanCopy As Boolean = True
                                            ' Push: the local file is copied into a temporary
                                            ' upload folder under the remote file's name
                                            ' component, and that copy is uploaded.
                                            Dim sUploadDirectory As String = IO.Path.Combine(EvlavelTempFolderPath, "FileShareUploads")
                                            Dim sUploadFilePath As String = String.Empty
                                            If Not IO.Directory.Exists(sUploadDirectory) Then
                                                IO.Directory.CreateDirectory(sUploadDirectory)
                                            End If
                                            sUploadFilePath = IO.Path.Combine(sUploadDirectory, IO.Path.GetFileName(oKHFile.KHFileName))
                                            ' A remote name that resolves outside the upload
                                            ' folder, such as "..", refuses the copy and ends the
                                            ' loop with no upload.
                                            If Not IsFileInFolder(sUploadFilePath, sUploadDirectory) Then
                                                bCanCopy = False
                                            Else
                                                If IO.File.Exists(sUploadFilePath) Then
                                                    DeleteFileHard(sUploadFilePath)
                                                End If

                                                If Not IO.File.Exists(sUploadFilePath) Then
                                                    bCanCopy = True
                                                    If bCanCopy Then
                                                        ' The temporary copy carries over the local
                                                        ' document's creation and write times.
                                                        IO.File.Copy(oExistingDoc.FilePath, sUploadFilePath)

                                                        IO.File.SetCreationTime(sUploadFilePath, IO.File.GetCreationTime(oExistingDoc.FilePath))
                                                        IO.File.SetLastWriteTime(sUploadFilePath, IO.File.GetLastWriteTime(oExistingDoc.FilePath))
                                                    End If
                                                End If
                                            End If

                                            If bCanCopy Then
                                                ' The target folder comes from the first link
                                                ' record, not from the shared folder record.
                                                oKHFiles = oKHFS.UploadFile(oFileShareDocs(0).ServerFolderID, sUploadFilePath, oKHFile.KHFileName, oExistingDoc.DocumentName)
                                            Else
                                                oKHFiles = Nothing
                                                Exit While
                                            End If

                                            If oKHFiles Is Nothing Then
                                                Exit While
                                            Else
                                                If oKHFiles.Count = 0 Then
                                                    oKHFiles = Nothing
                                                Else
                                                    Dim nIndex As Integer
                                                    Dim oUploadedFile As KHFileShare.iKHShareFile
                                                    ' Walks backwards so that RemoveAt does not shift
                                                    ' entries still to be visited. An uploaded file with
                                                    ' a new ID counts as a duplicate. The existing
                                                    ' remote file is downloaded and overwritten with the
                                                    ' local content, oExistingDoc's path points at that
                                                    ' download for the rest of this file's handling, and
                                                    ' the duplicate is deleted from the server.
                                                    For nIndex = oKHFiles.Count To 1 Step -1
                                                        oUploadedFile = oKHFiles(nIndex - 1)
                                                        If oUploadedFile.KHFileId <> oKHFile.KHFileId Then
                                                            oKHFile.KHDownload()
                                                            IO.File.Copy(oExistingDoc.FilePath, oKHFile.KHDownloadedTo, True)
                                                            oExistingDoc.FilePath = oKHFile.KHDownloadedTo
                                                            oUploadedFile.KHDelete()
                                                            oKHFiles.RemoveAt(nIndex - 1)
                                                        Else
                                                            Try
                                                                ' When the server kept the same ID, the local write
                                                                ' time takes the uploaded file's date, so both sides
                                                                ' compare as equal next time.
                                                                IO.File.SetLastWriteTime(oExistingDoc.FilePath, oUploadedFile.KHModificationDate)
                                                            Catch
                                                            End Try
                                                        End If
                                                    Next
                                                    ' An emptied list is set back to Nothing, so the
                                                    ' While loop uploads again if this was the first
                                                    ' try.
                                                    If oKHFiles.Count = 0 Then
                                                        oKHFiles = Nothing
                                                    End If
                                                End If
                                            End If
                                        End While

                                        ' A link record for the existing track reference is saved
                                        ' after the loop, whether or not any upload succeeded.
                                        oFSD = New FileShareDocument
                                        oFSD.DocFolderID = oFSMF.DocFolderID
                                        oFSD.DocumentID = oKHFile.KHFileId
                                        oFSD.ServerFolderID = oFSMF.ServerFolderID
                                        oFSD.ServerID = oFSMF.ServerID
                                        oFSD.TrackReference = oExistingDoc.TrackReference
                                        oFSD.Save()
                                        oFSD = Nothing
                                    End If
                                End If
                                ' Runs for every linked file that has a local document, whatever
                                ' the time comparison did. Names are compared ignoring case, and
                                ' renaming happens only for roots with doc folder ID 0.
                                If (MakeFilePathEvenSafer(oExistingDoc.DocumentName) & "_" & oExistingDoc.TrackReference.ToString & IO.Path.GetExtension(oExistingDoc.FilePath)).ToLower <> oKHFile.KHFileName.ToLower Then
                                    'rename file on server
                                    If oFSRF.ServerDocFolderID = 0 Then
                                        oKHFile.KHRename(MakeFilePathEvenSafer(oExistingDoc.DocumentName) & "_" & oExistingDoc.TrackReference.ToString & IO.Path.GetExtension(oExistingDoc.FilePath))
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' The folder is read again after the changes above. This call has no Try, so a
                    ' failure here goes to the caller.
                    oKHFolder = oKHFS.GetFolder(oFSMF.ServerFolderID)

                    'check for file not in list
                    Dim oFileList As New Generic.Dictionary(Of String, KHFileShare.iKHShareFile)
                    For Each oKHFile As KHFileShare.iKHShareFile In oKHFolder.KHFiles

                        ' Keys are lower-cased file names. Two remote files whose names differ
                        ' only in case produce the same key, and the second Add throws.
                        oFileList.Add(oKHFile.KHFileName.ToLower, oKHFile)
                    Next

                    ' Every local document in this doc folder needs a remote counterpart. If it
                    ' has none, it is either removed from the folder or uploaded.
                    For Each oDoc As DocumentListItem In DocumentListItem.GetDocumentList(sMatterCode, oFSMF.DocFolderID)
                        Dim bFound As Boolean = False

                        'do check by ref#
                        bFound = oFileList.ContainsKey((MakeFilePathEvenSafer(oDoc.DocumentName) & "_" & oDoc.TrackReference.ToString & IO.Path.GetExtension(oDoc.FilePath)).ToLower)

                        If Not bFound Then
                            ' Roots with a non-zero doc folder ID, whose files are never renamed,
                            ' can also match through a link record with the same track reference,
                            ' or through the plain "name.ext" form.
                            If oFSRF.ServerDocFolderID <> 0 Then
                                For Each sFileName As String In oFileList.Keys
                                    Dim oFSDocs As Generic.List(Of FileShareDocument) = Nothing
                                    Try
                                        oFSDocs = FileShareDocument.GetFileShareDocuments(oFileList.Item(sFileName), oFSMF.ServerID, oFSMF.DocFolderID)
                                    Catch ex As Exception
                                    End Try

                                    If Not oFSDocs Is Nothing AndAlso oFSDocs.Count > 0 AndAlso oFSDocs(0).TrackReference = oDoc.TrackReference Then
                                        bFound = True
                                        Exit For
                                    End If

                                    If sFileName.ToLower = (MakeFilePathEvenSafer(oDoc.DocumentName) & IO.Path.GetExtension(oDoc.FilePath)).ToLower Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        If Not bFound Then
                            'does not exist on server, delete file share doc
                            Dim sDocID As String = String.Empty
                            Dim dsDoc As DataSet = Nothing
                            Try
                                ' A document that has a link record for this doc folder was on the
                                ' server before, so its absence now means it was removed remotely.
                                Dim sSQL As String = GetSQLStatement("GetFileShareDocumentID", sMatterCode, oDoc.TrackReference, oDoc.FilePath, oFSMF.ServerID)
                                dsDoc = FillDataSetFromSQLStatement(sSQL)
                            Catch ex As Exception
                                WriteEventLogError("FileSharingGlobals.SynchronizeFolderShares - Get File Share Document ID", ex)
                            End Try
                            If Not dsDoc Is Nothing Then
                                If Not dsDoc.Tables Is Nothing AndAlso dsDoc.Tables.Count > 0 Then
                                    If Not dsDoc.Tables(0).Columns Is Nothing AndAlso dsDoc.Tables(0).Columns.Contains("FileSharingDocumentID") Then
                                        If Not dsDoc.Tables(0).Rows Is Nothing AndAlso dsDoc.Tables(0).Rows.Count > 0 Then
                                            For Each oRow As DataRow In dsDoc.Tables(0).Rows
                                                ' Only rows for this doc folder count. If several
                                                ' match, the ID from the last one is kept.
                                                If oRow.Item("FileSharingDocFoldersID") = oFSMF.DocFolderID Then
                                                    sDocID = oRow("FileSharingDocumentID").ToString
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                                Try
                                    dsDoc.Dispose()
                                Catch
                                End Try
                                dsDoc = Nothing
                            End If

                            If Not String.IsNullOrEmpty(sDocID) Then
                                ' Builds <removedocsfromfolders><remove trackreference=".."
                                ' fromfolder=".."/></removedocsfromfolders>, naming this document
                                ' and only this doc folder, for RemoveDocsFromDocFolder.
                                Dim docsDeleted As New Xml.XmlDocument
                                Dim elemRootElem As Xml.XmlElement = docsDeleted.CreateElement("removedocsfromfolders")
                                docsDeleted.AppendChild(elemRootElem)

                                Dim elemDelete As Xml.XmlElement = docsDeleted.CreateElement("remove")
                                elemRootElem.AppendChild(elemDelete)

                                Dim attRemove As Xml.XmlAttribute = docsDeleted.CreateAttribute("trackreference")
                                attRemove.Value = oDoc.TrackReference.ToString
                                elemDelete.Attributes.SetNamedItem(attRemove)

                                attRemove = docsDeleted.CreateAttribute("fromfolder")
                                attRemove.Value = oFSMF.DocFolderID.ToString
                                elemDelete.Attributes.SetNamedItem(attRemove)

                                Dim sSql As String = GetSQLStatement("RemoveDocsFromDocFolder", docsDeleted.OuterXml)
                                ExecuteNonQueryFromSQLStatement(sSql)
                            Else
                                'upload file
                                Dim bCanCopy As Boolean = True
                                Dim oUploadedFiles As Generic.List(Of KHFileShare.iKHShareFile) = Nothing
                                Dim sUploadDirectory As String = IO.Path.Combine(EvlavelTempFolderPath, "FileShareUploads")
                                Dim sUploadFilePath As String = String.Empty
                                If Not IO.Directory.Exists(sUploadDirectory) Then
                                    IO.Directory.CreateDirectory(sUploadDirectory)
                                End If
                                sUploadFilePath = IO.Path.Combine(sUploadDirectory, MakeFilePathEvenSafer(oDoc.DocumentName) & "_" & oDoc.TrackReference.ToString & IO.Path.GetExtension(oDoc.FilePath))

                                Dim bValidFile As Boolean = True
                                Dim sFileError As String = String.Empty
                                ' A leftover temporary file of the same name is deleted before the
                                ' fresh copy is made.
                                If IO.File.Exists(sUploadFilePath) Then
                                    DeleteFileHard(sUploadFilePath)
                                End If

                                If Not IO.File.Exists(sUploadFilePath) Then
                                    Try
                                        If IO.File.Exists(oDoc.FilePath) Then
                                            bCanCopy = True
                                            If bCanCopy Then
                                                IO.File.Copy(oDoc.FilePath, sUploadFilePath)
                                                ' Normal attributes clear any read-only or other
                                                ' flags copied from the source. The source's
                                                ' creation and write times are then carried over.
                                                IO.File.SetAttributes(sUploadFilePath, IO.FileAttributes.Normal)
                                                IO.File.SetCreationTime(sUploadFilePath, IO.File.GetCreationTime(oDoc.FilePath))
                                                IO.File.SetLastWriteTime(sUploadFilePath, IO.File.GetLastWriteTime(oDoc.FilePath))
                                            End If
                                        Else
                                            bValidFile = False
                                            ' Errors collect in sFileError, separated by blank
                                            ' lines, and are written below as a single event log
                                            ' entry.
                                            If Not String.IsNullOrEmpty(sFileError) Then sFileError = sFileError & vbNewLine & vbNewLine
                                            sFileError = sFileError & "File Not Found: " & oDoc.FilePath
                                        End If
                                    Catch ex As Exception
                                        bValidFile = False
                                        If Not String.IsNullOrEmpty(sFileError) Then sFileError = sFileError & vbNewLine & vbNewLine
                                        sFileError = sFileError & ex.Message
                                    End Try
                                End If


                                Try
                                    ' An upload happens only if the temporary copy exists, so a
                                    ' missing source produces no upload and the error is logged.
                                    If IO.File.Exists(sUploadFilePath) Then
                                        If bCanCopy Then
                                            oUploadedFiles = oKHFS.UploadFile(oKHFolder.KHFolderId, sUploadFilePath, MakeFilePathEvenSafer(oDoc.DocumentName) & "_" & oDoc.TrackReference.ToString & IO.Path.GetExtension(oDoc.FilePath), oDoc.DocumentName)
                                        Else
                                            oUploadedFiles = Nothing
                                        End If

                                        ' Both Nothing and an empty list count as a failed upload.
                                        If oUploadedFiles Is Nothing Then
                                            bValidFile = False
                                            If Not String.IsNullOrEmpty(sFileError) Then sFileError = sFileError & vbNewLine & vbNewLine
                                            sFileError = sFileError & "File Not Uploaded: " & oDoc.FilePath
                                        ElseIf oUploadedFiles.Count = 0 Then
                                            bValidFile = False
                                            If Not String.IsNullOrEmpty(sFileError) Then sFileError = sFileError & vbNewLine & vbNewLine
                                            sFileError = sFileError & "File Not Uploaded: " & oDoc.FilePath
                                        End If
                                    End If
                                Catch ex As Exception
                                    bValidFile = False
                                    If Not String.IsNullOrEmpty(sFileError) Then sFileError = sFileError & vbNewLine & vbNewLine
                                    sFileError = sFileError & ex.Message
                                End Try

                                If Not bValidFile Then
                                    WriteEventLogEntry("File Upload Error, had to skip entry" & vbNewLine & sFileError, EventLogEntryType.Error)
                                End If

                                If Not oUploadedFiles Is Nothing Then
                                    ' Each returned file gets its own link record to this
                                    ' document. The local write time follows its modification
                                    ' date, so the next comparison finds the two sides equal.
                                    For Each oShareFile As KHFileShare.iKHShareFile In oUploadedFiles
                                        Try
                                            IO.File.SetLastWriteTime(oDoc.FilePath, oShareFile.KHModificationDate)
                                        Catch
                                        End Try

                                        'Create FSD Record
                                        Dim oNewFSD As New FileShareDocument
                                        oNewFSD.DocFolderID = oFSMF.DocFolderID
                                        oNewFSD.DocumentID = oShareFile.KHFileId
                                        oNewFSD.ServerFolderID = oFSMF.ServerFolderID
                                        oNewFSD.ServerID = oFSMF.ServerID
                                        oNewFSD.TrackReference = oDoc.TrackReference
                                        oNewFSD.Save()
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Settles and caches the logon state for a doc folder ID. If the logon lookup returns Nothing
    ''' or an empty list, a non-zero ID checks ID 0 first and takes over its state. ID 0 itself has
    ''' no fallback.
    ''' </summary>
    Public Shared Sub CheckFileSharingLogons(ByVal nDocFolderID As Integer)
        If Not moFileSharingLogonsChecked.ContainsKey(nDocFolderID) Then
            moFileSharingLogonsChecked.Add(nDocFolderID, False)
        End If
        ' A cached result returns at once; only a False flag makes the lookup run again.
        If moFileSharingLogonsChecked(nDocFolderID) Then Exit Sub

        If Not moFileSharingLoggedIn.ContainsKey(nDocFolderID) Then
            moFileSharingLoggedIn.Add(nDocFolderID, False)
        End If

        ' Marked as checked before the lookup. The early exits below keep this flag, except the
        ' empty-list branch, which copies ID 0's flag.
        moFileSharingLogonsChecked(nDocFolderID) = True
        ' Example: ID 5 has no logons and ID 0 has one. ID 0 is checked, found logged in, and
        ' enables sharing. ID 5 then copies True and exits without reaching the enabled-flag step.
        If KHFSHandlerLogon.GetKHFSHandlerLogons(nDocFolderID) Is Nothing Then
            moFileSharingLoggedIn(nDocFolderID) = False
            If Not nDocFolderID = 0 Then
                CheckFileSharingLogons(0)
                moFileSharingLoggedIn(nDocFolderID) = moFileSharingLoggedIn(0)
                Exit Sub
            End If
        ElseIf KHFSHandlerLogon.GetKHFSHandlerLogons(nDocFolderID).Count > 0 Then
            moFileSharingLoggedIn(nDocFolderID) = True
        Else
            If Not nDocFolderID = 0 Then
                CheckFileSharingLogons(0)
                moFileSharingLoggedIn(nDocFolderID) = moFileSharingLoggedIn(0)
                ' This branch also copies ID 0's checked flag, so if ID 0 is left to be rechecked,
                ' this ID is rechecked too. The Nothing branch above keeps this ID marked as
                ' checked.
                moFileSharingLogonsChecked(nDocFolderID) = moFileSharingLogonsChecked(0)

                Exit Sub
            End If
        End If

        ' Once sharing is enabled, a folder found not logged in stays unchecked, so later calls
        ' retry its logon. Otherwise the folder's result becomes the shared enabled flag.
        If mbFileSharingEnabled AndAlso Not moFileSharingLoggedIn(nDocFolderID) Then
            moFileSharingLogonsChecked(nDocFolderID) = False
        Else
            mbFileSharingEnabled = moFileSharingLoggedIn(nDocFolderID)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the path's parent directory, fully resolved, equals the folder,
    ''' ignoring case and trailing separators. With folder C:\T\U, the path C:\T\U\a.doc gives True.
    ''' C:\T\U\.. resolves to C:\T, whose parent C:\ differs, so it gives False.
    ''' </summary>
    Private Shared Function IsFileInFolder(ByVal sFilePath As String, ByVal sFolder As String) As Boolean
        If String.IsNullOrEmpty(IO.Path.GetFileName(sFilePath)) Then Return False
        Dim sFullFolder As String = IO.Path.GetFullPath(sFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim sFileFolder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(sFilePath))
        ' GetDirectoryName returns Nothing for a root path, and that counts as outside the folder.
        If sFileFolder Is Nothing Then Return False
        Return String.Equals(sFileFolder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), sFullFolder, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the cached logon state, calling CheckFileSharingLogons first when there is no
    ''' settled result. Every path that marks an ID as checked has created its logged-in entry
    ''' first, so the read on return always finds it.
    ''' </summary>
    Public Shared Function FileSharingLoggedIn(ByVal nDocFolderID As Integer) As Boolean
        If Not moFileSharingLogonsChecked.ContainsKey(nDocFolderID) Then
            moFileSharingLogonsChecked.Add(nDocFolderID, False)
        End If

        If Not moFileSharingLogonsChecked(nDocFolderID) Then
            CheckFileSharingLogons(nDocFolderID)
        End If

        Return moFileSharingLoggedIn(nDocFolderID)
    End Function
#End Region
End Class
