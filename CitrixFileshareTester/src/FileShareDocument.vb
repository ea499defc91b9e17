''' <summary>
''' Represents the link between a tracked document and a file on a file-share server. It reads and
''' writes that link through named SQL statements that come from ResCode and are run by DBCode.
''' GetFileShareDocuments looks up the links for one share file and server. When no link exists but
''' the file name is already tracked, it creates and saves a new link on the spot. Save writes the
''' track reference, doc folder, server and document ID, and Delete reuses Save with an empty
''' document ID instead of running its own statement. Database errors are logged to the event log
''' and become a False result or an empty list instead of an exception.
''' </summary>
Public Class FileShareDocument
    Public Property DocFolderID() As Integer
    Public Property ServerID() As Integer
    Public Property ServerFolderID() As String
    Public Property DocumentID() As String
    Public Property TrackReference() As Integer

    ''' <summary>
    ''' Clearing DocumentID before saving is how a link is removed: the stored row keeps its track
    ''' reference, folder and server but loses its document ID. This object also stays in that
    ''' cleared state afterwards.
    ''' </summary>
    Public Function Delete() As Boolean
        DocumentID = String.Empty
        Return Save()
    End Function
    Public Function Save() As Boolean
        Dim sSQL As String
        ' Four slots, indexes 0 to 3, whose order must match the placeholders of the
        ' FileSharingSaveFSDocument statement.
        Dim oParams(3) As String

        Try
            oParams(0) = TrackReference.ToString
            oParams(1) = DocFolderID.ToString
            oParams(2) = ServerID.ToString
            oParams(3) = DocumentID
            sSQL = ResCode.GetSQLStatement("FileSharingSaveFSDocument", oParams)
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("FileShareDocument.Save", ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function GetFileShareDocuments(oKHFile As KHFileShare.iKHShareFile, nServerID As Integer, nDocFolderID As Integer) As List(Of FileShareDocument)
        Dim oFSDocument As FileShareDocument
        Dim oDocuments As New List(Of FileShareDocument)
        Dim sKHFileId As String = String.Empty
        sKHFileId = oKHFile.KHFileId
        Dim oTable As DataTable = Nothing
        Dim oDataRow As DataRow

        Dim nTrackRef As Integer
        Dim sSQL As String

        Dim oParams(1) As String

        Try
            oParams(0) = sKHFileId
            oParams(1) = nServerID.ToString
            sSQL = ResCode.GetSQLStatement("FileSharingGetFSDocument", oParams)

            oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch ex As Exception
            WriteEventLogError("FileShareDocument.GetFileShareDocuments", ex)
            Return oDocuments
        End Try

        If oTable Is Nothing Then Return oDocuments

        ' With no stored link, the file name is checked against tracked files. A non-zero track
        ' reference yields a new link that is saved and returned, while zero returns an empty
        ' list.
        If oTable.Rows.Count = 0 Then
            ReDim oParams(0)
            oParams(0) = oKHFile.KHFileName
            sSQL = ResCode.GetSQLStatement("IsFileInSystem", oParams)
            nTrackRef = DBCode.ExecuteScalarFromSQLStatement(sSQL)

            If nTrackRef <> 0 Then
                oFSDocument = New FileShareDocument
                oFSDocument.DocFolderID = nDocFolderID
                oFSDocument.DocumentID = oKHFile.KHFileId
                oFSDocument.ServerFolderID = oKHFile.KHParentId
                oFSDocument.TrackReference = nTrackRef
                oFSDocument.ServerID = nServerID
                oFSDocument.Save()
                oDocuments.Add(oFSDocument)
            Else
                oTable.Dispose()
                oTable = Nothing
                Return oDocuments
            End If
        End If

        For Each oDataRow In oTable.Rows
            oFSDocument = New FileShareDocument
            ' Rows without a track reference are skipped, so the list can be shorter than the row
            ' count.
            If IsDBNull(oDataRow.Item("TrackReference")) = True Then Continue For
            oFSDocument.TrackReference = CInt(oDataRow.Item("TrackReference"))
            oFSDocument.DocumentID = CStr(oDataRow.Item("FileSharingDocumentID"))
            oFSDocument.DocFolderID = CInt(oDataRow.Item("FileSharingDocFoldersID"))
            oFSDocument.ServerFolderID = CStr(oDataRow.Item("FileSharingServerFolderID"))
            oFSDocument.ServerID = CInt(oDataRow.Item("FileSharingServersID"))

            oDocuments.Add(oFSDocument)
        Next

        oTable.Dispose()
        oTable = Nothing

        Return oDocuments
    End Function


End Class
