' Copies pasted or dropped documents into a case diary as attachment records and places each file
' at the storage path the database returns. The matter-based CopyDocuments first finds or creates
' a diary action, then hands the same list string and data object to the action-based overload.
' That overload merges the XML list with any dropped files and stages each file in a temp folder.
' It then inserts an attachment row and copies the staged file to the returned UNC or local path,
' deleting the row when the insert reports an error or both copy attempts throw. GetDocumentList
' reads a matter's documents into DocumentListItem objects and calls SetDocumentName on each only
' after the row fields are filled.
Imports System.Windows

''' <summary>
''' One document row for a matter. The shared members handle pasting documents into a diary and
''' listing a matter's documents.
''' </summary>
Public Class DocumentListItem
    ''' <summary>
    ''' Passed unchanged through both CopyDocuments overloads; the values are fixed explicitly at 0,
    ''' 1 and 2.
    ''' </summary>
    Public Enum GoToWhere
        CaseDiary = 0
        DocManager = 1
        Stay = 2
    End Enum
    ''' <summary>
    ''' Attaches every doc element to diary action nActionID and returns nActionID when the loop
    ''' finishes. It returns 0 at once when a doc element lacks a required attribute or no file name
    ''' can be derived, and docs already processed by then stay attached.
    ''' </summary>
    Public Shared Function CopyDocuments(ByVal strDocList As String, ByVal oDO As IDataObject, ByVal nActionID As Integer, ByVal nGoTo As GoToWhere, ByVal sSetDocumentClass As String) As Integer
        Dim xmlDoc As Xml.XmlDocument = Nothing
        Dim eleParent As Xml.XmlElement = Nothing
        Dim eleNew As Xml.XmlElement
        Dim eleAtt As Xml.XmlAttribute = Nothing
        Dim sIMDocID As String
        Dim sFilePath As String
        Dim sNewFilePath As String
        Dim sNewFolder As String
        Dim sTrackReference As String
        Dim sCaseCode As String = ""
        ' Turns a null class into an empty string so the later comparisons with "" behave the same
        ' for both.
        If String.IsNullOrEmpty(sSetDocumentClass) Then
            sSetDocumentClass = ""
        End If
        Dim bPastedWithoutTrackReference As Boolean = False
        Try
            Dim sDocList As String = strDocList
            ' A list that is empty or does not begin exactly with "<copydocs>" (for example one
            ' with an XML declaration or leading whitespace) is replaced by an empty copydocs
            ' root, so only dropped files would be processed.
            If String.IsNullOrEmpty(sDocList) = True Then
                xmlDoc = New Xml.XmlDocument
                eleParent = xmlDoc.CreateElement("copydocs")
                xmlDoc.AppendChild(eleParent)
                sDocList = xmlDoc.InnerXml
            Else
                If sDocList.IndexOf("<copydocs>") <> 0 Then
                    xmlDoc = New Xml.XmlDocument
                    eleParent = xmlDoc.CreateElement("copydocs")
                    xmlDoc.AppendChild(eleParent)
                    sDocList = xmlDoc.InnerXml
                End If
            End If
            ' A parse failure is swallowed and leaves the document empty, which the InnerXml check
            ' below turns into a fresh empty root.
            xmlDoc = New Xml.XmlDocument
            Try
                xmlDoc.LoadXml(sDocList)
            Catch
            End Try
            If String.IsNullOrEmpty(xmlDoc.InnerXml) = True Then
                xmlDoc = New Xml.XmlDocument
                eleParent = xmlDoc.CreateElement("copydocs")
                xmlDoc.AppendChild(eleParent)
            End If
            Try
                ' Finds the root element by name; if the parsed root has another name this yields
                ' Nothing and the fallback below rebuilds an empty root.
                eleParent = xmlDoc.SelectSingleNode("copydocs")
            Catch
            End Try
            If eleParent Is Nothing Then
                xmlDoc = New Xml.XmlDocument
                eleParent = xmlDoc.CreateElement("copydocs")
                xmlDoc.AppendChild(eleParent)
            End If
        Catch
            xmlDoc = New Xml.XmlDocument
            eleParent = xmlDoc.CreateElement("copydocs")
            xmlDoc.AppendChild(eleParent)
        End Try
        ' Each dropped file becomes a doc element with an empty imdocid and trackreference "0", so
        ' it is handled as a new capture rather than a copy of an existing attachment.
        If Not oDO Is Nothing Then
            If oDO.GetDataPresent(DataFormats.FileDrop) Then
                'get file path
                For Each pastedFile In CType(oDO.GetData(DataFormats.FileDrop), IEnumerable)
                    sFilePath = pastedFile
                    Dim bIsDirectory As Boolean = False
                    Try
                        ' If the existence check throws, the entry is treated as a plain file
                        ' path.
                        bIsDirectory = System.IO.Directory.Exists(sFilePath)
                    Catch
                    End Try
                    If bIsDirectory = False Then
                        eleNew = xmlDoc.CreateElement("doc")
                        eleParent.AppendChild(eleNew)
                        eleAtt = xmlDoc.CreateAttribute("imdocid")
                        eleAtt.Value = ""
                        eleNew.Attributes.SetNamedItem(eleAtt)
                        eleAtt = xmlDoc.CreateAttribute("trackreference")
                        eleAtt.Value = "0"
                        eleNew.Attributes.SetNamedItem(eleAtt)
                        eleAtt = xmlDoc.CreateAttribute("filepath")
                        eleAtt.Value = sFilePath
                        eleNew.Attributes.SetNamedItem(eleAtt)
                    Else
                        ' A dropped folder is expanded recursively to every file in all of its
                        ' subfolders; the folder itself gets no doc element.
                        Dim oFolderFiles As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(sFilePath, "*.*", System.IO.SearchOption.AllDirectories)
                        If Not oFolderFiles Is Nothing Then
                            If oFolderFiles.Count > 0 Then
                                For Each DirFile In oFolderFiles
                                    Dim eleDoc As Xml.XmlElement
                                    eleDoc = xmlDoc.CreateElement("doc")
                                    eleParent.AppendChild(eleDoc)
                                    eleAtt = xmlDoc.CreateAttribute("imdocid")
                                    eleAtt.Value = ""
                                    eleDoc.Attributes.SetNamedItem(eleAtt)
                                    eleAtt = xmlDoc.CreateAttribute("trackreference")
                                    eleAtt.Value = "0"
                                    eleDoc.Attributes.SetNamedItem(eleAtt)
                                    eleAtt = xmlDoc.CreateAttribute("filepath")
                                    eleAtt.Value = DirFile
                                    eleDoc.Attributes.SetNamedItem(eleAtt)
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        End If
        'copy the document into a temp folder
        sNewFolder = Globals.CreateATempFolder(False)
        ' Walks both the doc elements that came with the list and those just added for dropped
        ' files, staging each copy in the one temp folder created above.
        For Each eleDoc As Xml.XmlElement In eleParent.SelectNodes("doc")
            'get docid for iManage if available
            sNewFilePath = ""
            sIMDocID = ""
            sTrackReference = ""
            ' The imdocid attribute is read only while IManageHandler.bImanageActive is True; if
            ' it is missing, the null attribute throws and the whole call returns 0.
            If IManageHandler.bImanageActive = True Then
                Try
                    eleAtt = eleDoc.Attributes.GetNamedItem("imdocid")
                    sIMDocID = eleAtt.Value
                Catch ex As Exception
                    Return 0
                End Try
            Else
                sIMDocID = ""
            End If
            If Not sIMDocID = "" Then
                ' An empty result from GetIMDocument falls through to the filepath attribute
                ' below.
                sNewFilePath = IManageHandler.GetIMDocument(sIMDocID, sNewFolder)
            End If
            If sNewFilePath = "" Then
                Try
                    eleAtt = eleDoc.Attributes.GetNamedItem("filepath")
                    sNewFilePath = eleAtt.Value
                Catch ex As Exception
                    Return 0
                End Try
                If sNewFilePath = "" Then
                    Return 0
                End If
                Dim sFileName As String = ""
                Try
                    If sNewFilePath.LastIndexOf("\") > -1 Then
                        sFileName = sNewFilePath.Substring(sNewFilePath.LastIndexOf("\") + 1)
                    ElseIf sNewFilePath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        If sNewFilePath.LastIndexOf("/") > -1 Then
                            sFileName = sNewFilePath.Substring(sNewFilePath.LastIndexOf("/") + 1)
                        End If
                    End If
                Catch ex As Exception

                End Try
                If sFileName = "" Then
                    Return 0
                End If
                ' A leftover file of the same name is removed first, because File.Copy without
                ' overwrite throws when the target exists.
                Try
                    If System.IO.File.Exists(sNewFolder & "\" & sFileName) = True Then
                        Globals.DeleteFileHard(sNewFolder & "\" & sFileName)
                    End If
                    If sNewFilePath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                        My.Computer.Network.DownloadFile(sNewFilePath, sNewFolder & "\" & sFileName)
                    Else
                        System.IO.File.Copy(sNewFilePath, sNewFolder & "\" & sFileName)
                    End If
                    ' The path is repointed to the staged copy only when the copy or download
                    ' succeeded; after a failure the original source path is what gets recorded
                    ' and copied later.
                    sNewFilePath = sNewFolder & "\" & sFileName
                Catch
                End Try
            End If
            'get trackreference
            eleAtt = eleDoc.Attributes.GetNamedItem("trackreference")
            ' A missing or empty track reference counts as "0", meaning a new capture with no
            ' stored attachment to copy from.
            If eleAtt Is Nothing = False Then
                If String.IsNullOrEmpty(eleAtt.Value) Then
                    sTrackReference = "0"
                Else
                    sTrackReference = eleAtt.Value
                End If
            Else
                sTrackReference = "0"
            End If
            'insert the attachment
            'name
            'document
            'type
            'linktorecord
            'documentclass
            'system
            'outlook entry id if e-mail
            Dim sName As String = ""
            Dim sDocument As String = ""
            Dim sType As String = ""
            Dim sFileType As String = ""
            Dim sDocumentClass As String = sSetDocumentClass
            Dim sSystem As String = ""
            Dim sDictationFile As String = ""
            Dim sSource As String = ""
            ' For a copy of an existing attachment, its stored metadata is reused. A failed query
            ' or an empty result leaves every field blank, so the values are derived from the file
            ' name instead.
            If Not sTrackReference = "0" Then
                Dim sSQL As String
                Dim oDT As DataTable
                Try
                    sSQL = ResCode.GetSQLStatement("GetDiaryAttachmentForCopy", New String() {sTrackReference})
                    oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
                Catch
                    oDT = Nothing
                End Try
                If Not oDT Is Nothing AndAlso oDT.Rows.Count = 0 Then
                    oDT.Dispose()
                    oDT = Nothing
                End If
                If oDT Is Nothing = False Then
                    With oDT.Rows(0)
                        sName = .Item("NAME").ToString
                        sDocument = .Item("DOCUMENT").ToString
                        sType = .Item("TYPE").ToString
                        ' An explicit class passed by the caller takes precedence over the stored
                        ' class.
                        If sSetDocumentClass = "" Then
                            sDocumentClass = .Item("DOCCLASS").ToString
                        End If
                        sSystem = .Item("SYSTEM").ToString
                        sDictationFile = .Item("DICTATIONFILE").ToString
                        sSource = .Item("SOURCE").ToString
                    End With
                    oDT.Dispose()
                    oDT = Nothing
                End If
            End If
            ' Uses the file name without its extension. For example, "C:\T\Report.final.docx"
            ' gives "Report.final". With no dot, the second Substring throws and the name without
            ' its folder, such as "Report", is kept.
            If sDocument = "" Then
                If Not String.IsNullOrEmpty(sNewFilePath) Then
                    Try
                        sDocument = sNewFilePath.Substring(sNewFilePath.LastIndexOf("\") + 1)
                        sDocument = sDocument.Substring(0, sDocument.LastIndexOf("."))
                    Catch
                    End Try
                End If
            End If
            ' The stored file type keeps the whole upper-cased extension, while the type is cut to
            ' three characters. For example, ".docx" gives a file type of "DOCX" and a type of
            ' "DOC".
            If sType = "" Then
                If Not String.IsNullOrEmpty(sNewFilePath) Then
                    Try
                        sFileType = IO.Path.GetExtension(sNewFilePath).TrimStart("."c).ToUpper
                        If sFileType.Length > 3 Then
                            sType = sFileType.Substring(0, 3)
                        Else
                            sType = sFileType
                        End If
                    Catch
                    End Try
                End If
            Else
                sFileType = sType
            End If
            ' Defaults for fields that neither the stored attachment nor the caller supplied.
            If sDocumentClass = "" Then
                sDocumentClass = "GEN"
            End If
            If sSystem = "" Then
                sSystem = "N"
            End If
            If sDictationFile = "" Then
                sDictationFile = "N"
            End If
            ' For copies, every "_<trackreference>." fragment is removed from the name, and "
            ' (Copied)" is appended only if it is not already present, so copying a copy does not
            ' stack the suffix; new captures are always sourced as "Captured".
            If Not sTrackReference = "0" Then
                sDocument = sDocument.Replace("_" & sTrackReference & ".", "")
                If Not sDocument.Contains("(Copied)") Then
                    sDocument = sDocument & " (Copied)"
                End If
                If sSource = "" Then
                    sSource = "Copied"
                End If
            Else
                sSource = "Captured"
            End If
            ' Docs that end up with no document name are skipped without an insert.
            If Not sDocument = "" Then
                Dim nErrorCode As Integer = -1
                Dim nNewTrackReference As Integer = 0
                Dim sPath As String = ""
                Dim sUNCPath As String = ""
                Dim sErrorMessage As String = ""
                Dim sSQL As String
                Dim oDT As DataTable
                Try
                    ' Inserts the attachment with both timestamps formatted as yyyyMMdd HH:mm:ss
                    ' and "ADM" as both users; the first row of the result supplies the case code,
                    ' new track reference, target paths and an error code.
                    sSQL = ResCode.GetSQLStatement("CreateDiaryAttachment", New String() {nActionID.ToString, sName, sDocument, sNewFilePath, sFileType, sDocumentClass, Format(Date.Now, "yyyyMMdd HH:mm:ss"), "ADM", Format(Date.Now, "yyyyMMdd HH:mm:ss"), "ADM", sSystem, sDictationFile, sSource, ""})
                    oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
                Catch
                    oDT = Nothing
                End Try
                If Not oDT Is Nothing AndAlso oDT.Rows.Count = 0 Then
                    oDT.Dispose()
                    oDT = Nothing
                End If
                If oDT Is Nothing = False Then
                    With oDT.Rows(0)
                        sCaseCode = .Item("CaseCode").ToString
                        ' These columns are converted without DBNull checks and outside any Try,
                        ' so the statement must return values for all of them whenever it returns
                        ' a row.
                        nNewTrackReference = .Item("NewTrackReference")
                        sPath = .Item("Path")
                        sUNCPath = .Item("UNCPath")
                        nErrorCode = .Item("ErrorCode")
                        sErrorMessage = .Item("ErrorMessage")
                    End With
                    oDT.Dispose()
                    oDT = Nothing
                End If
                ' Rows of type "FOL" keep their inserted record, and no file is copied for them.
                If Not sType = "FOL" Then
                    Dim sExt As String
                    ' The extension comes from the file name in the UNC path. For example,
                    ' "\\srv\d\123.docx" gives "DOCX", and a name with no dot gives "".
                    If nErrorCode = 0 Then
                        sExt = sUNCPath
                        Dim nPosn As Integer = sExt.LastIndexOf("\")
                        If nPosn > -1 Then
                            sExt = sExt.Substring(nPosn + 1)
                        End If
                        nPosn = sExt.LastIndexOf(".")
                        If nPosn > -1 Then
                            sExt = sExt.Substring(nPosn + 1).ToUpper
                        Else
                            sExt = ""
                        End If
                        Dim bCopyProcessed As Boolean = False
                        Try
                            ' The UNC path is tried first and the local path second; once a copy
                            ' reports success, and IManageHandler.bImanageActive is True, the file
                            ' is stored under the new track reference.
                            bCopyProcessed = DocItem.CopyToNewPath(sNewFilePath, sUNCPath, sExt, nNewTrackReference, sCaseCode)
                            If bCopyProcessed = False Then
                                bCopyProcessed = DocItem.CopyToNewPath(sNewFilePath, sPath, sExt, nNewTrackReference, sCaseCode)
                            End If
                            If bCopyProcessed = True Then
                                If IManageHandler.bImanageActive = True Then
                                    IManageHandler.StoreFile(nNewTrackReference.ToString)
                                End If
                            End If
                        Catch
                            ' If the first attempt throws, only the local path is retried. If that
                            ' also throws, the newly inserted record is deleted and the doc is
                            ' flagged as pasted without a track reference.
                            Try
                                bCopyProcessed = DocItem.CopyToNewPath(sNewFilePath, sPath, sExt, nNewTrackReference, sCaseCode)
                                If bCopyProcessed = True Then
                                    If IManageHandler.bImanageActive = True Then
                                        IManageHandler.StoreFile(nNewTrackReference.ToString)
                                    End If
                                End If
                            Catch
                                Try
                                    'just remove the added record
                                    If Not nNewTrackReference = 0 Then
                                        Dim sDeleteSQL As String = ResCode.GetSQLStatement("DeleteDiaryAttachment", New String() {nNewTrackReference.ToString})
                                        DBCode.ExecuteNonQueryFromSQLStatement(sDeleteSQL)
                                    End If
                                Catch
                                End Try
                                bPastedWithoutTrackReference = True
                            End Try
                        End Try
                    Else
                        ' A non-zero error code from the insert means no copy is attempted and the
                        ' record just created is removed.
                        If Not nNewTrackReference = 0 Then
                            Dim sDeleteSQL As String = ResCode.GetSQLStatement("DeleteDiaryAttachment", New String() {nNewTrackReference.ToString})
                            DBCode.ExecuteNonQueryFromSQLStatement(sDeleteSQL)
                        End If
                    End If
                End If
            End If
        Next
        ' Returns the action id even when some docs were skipped or their records removed.
        Return nActionID
    End Function
    ''' <summary>
    ''' Resolves a diary action for strMatter, reusing the action of the first copied attachment
    ''' found or creating a new diary step. It then delegates to the action-based overload and
    ''' returns its result, or 0 when no action id was obtained.
    ''' </summary>
    Public Shared Function CopyDocuments(ByVal strDocList As String, ByVal oDO As IDataObject, ByVal strMatter As String, ByVal nGoto As GoToWhere, ByVal sSetDocumentClass As String) As Integer
        Dim xmlDoc As Xml.XmlDocument = Nothing
        Dim eleParent As Xml.XmlElement = Nothing
        Dim eleAtt As Xml.XmlAttribute = Nothing
        Dim sDocument As String = ""
        Dim nActionID As Integer
        If String.IsNullOrEmpty(sSetDocumentClass) Then
            sSetDocumentClass = ""
        End If
        Dim sDocList As String
        ' Normalizes the list string the same way as the action-based overload, so eleParent is
        ' always a usable copydocs root.
        Try
            sDocList = strDocList
            If String.IsNullOrEmpty(sDocList) = True Then
                xmlDoc = New Xml.XmlDocument
                eleParent = xmlDoc.CreateElement("copydocs")
                xmlDoc.AppendChild(eleParent)
                sDocList = xmlDoc.InnerXml
            Else
                If sDocList.IndexOf("<copydocs>") <> 0 Then
                    xmlDoc = New Xml.XmlDocument
                    eleParent = xmlDoc.CreateElement("copydocs")
                    xmlDoc.AppendChild(eleParent)
                    sDocList = xmlDoc.InnerXml
                End If
            End If
            xmlDoc = New Xml.XmlDocument
            Try
                xmlDoc.LoadXml(sDocList)
            Catch
            End Try
            If String.IsNullOrEmpty(xmlDoc.InnerXml) = True Then
                xmlDoc = New Xml.XmlDocument
                eleParent = xmlDoc.CreateElement("copydocs")
                xmlDoc.AppendChild(eleParent)
            End If
            Try
                eleParent = xmlDoc.SelectSingleNode("copydocs")
            Catch
            End Try
            If eleParent Is Nothing Then
                xmlDoc = New Xml.XmlDocument
                eleParent = xmlDoc.CreateElement("copydocs")
                xmlDoc.AppendChild(eleParent)
            End If
        Catch
            xmlDoc = New Xml.XmlDocument
            eleParent = xmlDoc.CreateElement("copydocs")
            xmlDoc.AppendChild(eleParent)
        End Try

        'look for the same trackreference as one already used in this paste
        For Each eleChild As Xml.XmlElement In eleParent.ChildNodes
            eleAtt = eleChild.Attributes.GetNamedItem("trackreference")
            If eleAtt Is Nothing OrElse String.IsNullOrEmpty(eleAtt.Value) = True Then
            ElseIf eleAtt.Value = "0" Then
            Else
                Dim sSQL As String
                Dim oDT As DataTable
                Try
                    sSQL = ResCode.GetSQLStatement("GetDiaryAttachmentForCopy", New String() {eleAtt.Value})
                    oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
                Catch
                    oDT = Nothing
                End Try
                If Not oDT Is Nothing AndAlso oDT.Rows.Count = 0 Then
                    oDT.Dispose()
                    oDT = Nothing
                End If
                If oDT Is Nothing = False Then
                    With oDT.Rows(0)
                        If Not IsDBNull(.Item("ACTIONID")) Then
                            nActionID = .Item("ACTIONID")
                        End If
                    End With
                    oDT.Dispose()
                    oDT = Nothing
                End If
            End If
            If nActionID = 0 Then
            Else
                Exit For
            End If
        Next
        ' No existing action was found, so a new diary step is created, named from the pasted
        ' content.
        If nActionID = 0 Then
            'create diary entry for pasted doc(s)
            Dim oDT As DataTable
            Try
                Dim sSubject As String = ""
                Dim sTopic As String = ""
                Dim sSQL As String
                Dim sPath As String
                ' Each dropped path contributes its name without folder or extension, joined by
                ' line breaks, and the first name becomes the topic. For example,
                ' "C:\a\Letter.docx" and "C:\a\Note.txt" give a document of "Letter" and "Note" on
                ' two lines and a topic of "Letter".
                If Not oDO Is Nothing Then
                    If oDO.GetDataPresent(DataFormats.FileDrop) Then
                        'get file path
                        For Each pastedFile In CType(oDO.GetData(DataFormats.FileDrop), IEnumerable)
                            sPath = pastedFile
                            'first remove file extension
                            sSubject = sPath
                            Try
                                sSubject = sSubject.Substring(sSubject.LastIndexOf("\") + 1)
                            Catch
                            End Try
                            Try
                                sSubject = sSubject.Substring(0, sSubject.LastIndexOf("."))
                            Catch
                            End Try
                            If sTopic = "" Then
                                Try
                                    sTopic = sSubject
                                Catch
                                End Try
                            End If
                            If Not sDocument = "" Then
                                sDocument = sDocument & vbNewLine
                            End If
                            sDocument = sDocument & sSubject
                        Next
                    End If
                End If
                ' Without dropped files, a name is derived only when the list holds exactly one
                ' doc. It comes from its file path for a new capture, or from the stored
                ' attachment's DOCUMENT and SUBJECT for a copy.
                If sDocument = "" Then
                    If eleParent.ChildNodes.Count = 1 Then
                        Dim eleChild As Xml.XmlElement = eleParent.ChildNodes.Item(0)
                        eleAtt = eleChild.Attributes.GetNamedItem("trackreference")
                        Dim sTrackReference As String = If(eleAtt Is Nothing, "", eleAtt.Value)
                        If String.IsNullOrEmpty(sTrackReference) Then
                            sTrackReference = "0"
                        End If
                        If sTrackReference = "0" Then
                            ' A doc with no filepath attribute makes this throw into the outer
                            ' Catch, so no step is created and the call returns 0.
                            eleAtt = eleChild.Attributes.GetNamedItem("filepath")
                            'get the filename
                            sPath = eleAtt.Value
                            If String.IsNullOrEmpty(sPath) = False Then
                                If sPath.LastIndexOf("\") > -1 Then
                                    sPath = sPath.Substring(sPath.LastIndexOf("\") + 1)
                                End If
                                If sPath.IndexOf("http://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                    If sPath.LastIndexOf("/") > -1 Then
                                        sPath = sPath.Substring(sPath.LastIndexOf("/") + 1)
                                    End If
                                End If
                                'get rid of extension
                                If sPath.LastIndexOf(".") > -1 Then
                                    sPath = sPath.Substring(0, sPath.LastIndexOf("."))
                                End If
                                If Not String.IsNullOrEmpty(sPath) Then
                                    sDocument = sPath
                                    sTopic = sPath
                                End If
                            End If
                        Else
                            Try
                                sSQL = ResCode.GetSQLStatement("GetDiaryAttachmentForCopy", New String() {sTrackReference})
                                oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
                            Catch
                                oDT = Nothing
                            End Try
                            If Not oDT Is Nothing AndAlso oDT.Rows.Count = 0 Then
                                oDT.Dispose()
                                oDT = Nothing
                            End If
                            If oDT Is Nothing = False Then
                                With oDT.Rows(0)
                                    sDocument = .Item("DOCUMENT").ToString
                                    sTopic = .Item("SUBJECT").ToString
                                End With
                                oDT.Dispose()
                                oDT = Nothing
                            End If
                        End If
                    End If
                    ' Falls back to a fixed name when nothing usable was found, such as for
                    ' several listed docs with no dropped files.
                    If String.IsNullOrEmpty(sDocument) Then
                        sDocument = "Pasted Documents"
                    End If
                End If
                If sTopic = "" Then
                    sTopic = "Pasted Documents"
                End If
                ' Creates the diary step for the matter; the NewActionID column of the first
                ' result row becomes the action the documents are attached to.
                sSQL = ResCode.GetSQLStatement("CreateDefaultServiceDiaryStep", New String() {"1", strMatter, sDocument, sTopic})
                oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
            Catch
                oDT = Nothing
            End Try
            If Not oDT Is Nothing AndAlso oDT.Rows.Count = 0 Then
                oDT.Dispose()
                oDT = Nothing
            End If
            If oDT Is Nothing = False Then
                With oDT.Rows(0)
                    If Not IsDBNull(.Item("NewActionID")) Then
                        nActionID = .Item("NewActionID")
                    End If
                End With
                oDT.Dispose()
                oDT = Nothing
            End If
        Else
            'use the same actionid for the case diary entry
            Dim sSQL As String
            Dim oDT As DataTable
            ' An attachment already belongs to an action, so that diary step is copied to this
            ' matter and the copy's NewActionID is used.
            Try
                sSQL = ResCode.GetSQLStatement("CopyServiceDiaryStep", New String() {strMatter, nActionID.ToString})
                oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
            Catch
                oDT = Nothing
                nActionID = 0
            End Try
            ' Resets the id before reading the result, so a failed or empty copy query yields 0
            ' and no documents are attached, instead of attaching them to the original action.
            nActionID = 0
            If Not oDT Is Nothing AndAlso oDT.Rows.Count = 0 Then
                oDT.Dispose()
                oDT = Nothing
            End If
            If oDT Is Nothing = False Then
                With oDT.Rows(0)
                    If Not IsDBNull(.Item("NewActionID")) Then
                        nActionID = .Item("NewActionID")
                    End If
                End With
                oDT.Dispose()
                oDT = Nothing
            End If
        End If
        If Not nActionID = 0 Then
            ' Passes the original list string and data object, so the action-based overload parses
            ' the list and reads the dropped files again itself.
            CopyDocuments = CopyDocuments(strDocList, oDO, nActionID, nGoto, sSetDocumentClass)
        End If
    End Function
    ''' <summary>
    ''' Lists a matter's documents in one folder by passing the IManageHandler document listing XML
    ''' into the GetDocumentsIM query. If that listing fails, "&lt;IMDocs/&gt;" is sent instead.
    ''' Returns an empty list, never Nothing, when the query fails or finds no rows.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal sMatterCode As String, ByVal nDocFolderID As Integer) As List(Of DocumentListItem)
        Dim oItems As List(Of DocumentListItem)
        Dim oItem As DocumentListItem
        Dim xmlDoc As Xml.XmlDocument = Nothing
        Try
            xmlDoc = IManageHandler.ListIMDocs(sMatterCode)
        Catch ex As Exception
        End Try
        Dim sSQL As String
        Dim oDT As DataTable = Nothing
        Dim oDR As DataRow
        Try
            sSQL = ResCode.GetSQLStatement("GetDocumentsIM", New String() {sMatterCode, "0", nDocFolderID.ToString, If(xmlDoc Is Nothing, "<IMDocs/>", xmlDoc.OuterXml)})
            oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch
            Return New List(Of DocumentListItem)
        End Try
        If oDT Is Nothing Then
            Return New List(Of DocumentListItem)
        End If
        If oDT.Rows.Count = 0 Then
            oDT.Dispose()
            oDT = Nothing
            Return New List(Of DocumentListItem)
        End If
        oItems = New List(Of DocumentListItem)
        For Each oDR In oDT.Rows
            oItem = New DocumentListItem
            oItem.MatterCode = sMatterCode
            ' A null track reference is stored as 0.
            If Not IsDBNull(oDR("TrackReference")) Then
                oItem.TrackReference = oDR("TrackReference")
            Else
                oItem.TrackReference = 0
            End If
            ' ToString turns DBNull values into empty strings, so SetDocumentName never sees
            ' Nothing in these fields.
            oItem.FilePath = oDR("FilePath").ToString
            oItem.Source = oDR("DocumentSource").ToString
            oItem.RowFileType = oDR("TYPE").ToString
            oItem.RowSubject = oDR("Subject").ToString
            oItem.RowDocument = oDR("Document").ToString
            'the document name has the possibility of being the filename and not the document description
            oItem.SetDocumentName()
            oItems.Add(oItem)
        Next
        oDT.Dispose()
        oDT = Nothing
        Return oItems
    End Function
    ''' <summary>
    ''' For e-mail messages (a source containing "e-mail" in any case, and type MSG or OFT), uses
    ''' the subject unless it is empty, otherwise the document text. For example, source "Inbound
    ''' E-mail", type "msg" and subject "Re: Terms" give "Re: Terms". It uses non-short-circuit And
    ''' and Or, so Source and RowFileType must be non-null before the call.
    ''' </summary>
    Private Sub SetDocumentName()
        If ((Source.ToLower.IndexOf("e-mail") > -1) And ((RowFileType.ToUpper = "MSG") Or (RowFileType.ToUpper = "OFT"))) Then
            If RowSubject = "" Then
                DocumentName = RowDocument
            Else
                DocumentName = RowSubject
            End If
        Else
            DocumentName = RowDocument
        End If
    End Sub
    ''' <summary>
    ''' Derived by SetDocumentName from the Row* values and Source; the other properties hold the
    ''' values of one GetDocumentsIM row.
    ''' </summary>
    Public Property DocumentName As String
    Public Property FilePath As String
    Public Property MatterCode As String
    Public Property TrackReference As Integer
    Public Property Source As String
    Public Property RowFileType As String
    Public Property RowSubject As String
    Public Property RowDocument As String

End Class
