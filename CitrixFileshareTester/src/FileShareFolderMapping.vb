''' <summary>
''' Maps a doc folder to a folder on each file-share server, together with that server's name, host,
''' type and collaboration settings. Save stores only the doc folder, server and server folder IDs
''' through the FileSharingSaveDocFolder statement. GetFileShareFolderMappings loads every mapping
''' for a folder and returns them keyed by server ID. Errors are written to the event log and
''' produce False or an empty dictionary rather than an exception.
''' </summary>
Public Class FileShareFolderMapping
    Public Property DocFolderID() As Integer
    Public Property ServerID() As Integer
    Public Property ServerName() As String
    Public Property ServerHost() As String
    Public Property ServerTypeID() As Integer
    Public Property ServerType() As String

    Public Property ServerFolderID() As String
    Public Property ServerCollabMatter() As String
    Public Property ServerCollabFolder() As String

    Public Function Save() As Boolean
        Dim sSQL As String
        ' Three slots whose order must match the placeholders of the FileSharingSaveDocFolder
        ' statement.
        Dim oParams(2) As String

        Try
            oParams(0) = DocFolderID.ToString
            oParams(1) = ServerID.ToString
            oParams(2) = ServerFolderID
            sSQL = ResCode.GetSQLStatement("FileSharingSaveDocFolder", oParams)
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("FileShareFolderMapping.Save", ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function GetFileShareFolderMappings(nFolderID As Integer) As Dictionary(Of Integer, FileShareFolderMapping)
        Dim oFSFolderMapping As FileShareFolderMapping
        Dim oFolderMappings As New Dictionary(Of Integer, FileShareFolderMapping)
        Dim oTable As DataTable = Nothing
        Dim oDataRow As DataRow

        Dim sSQL As String
        Dim oParams(0) As String

        Try
            oParams(0) = nFolderID.ToString
            sSQL = ResCode.GetSQLStatement("FileSharingGetFolderMappings", oParams)

            oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch ex As Exception
            WriteEventLogError("FileShareFolderMapping.GetFileShareFolderMappings", ex)
            Return oFolderMappings
        End Try

        If oTable Is Nothing Then Return oFolderMappings
        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Return oFolderMappings
        End If

        For Each oDataRow In oTable.Rows
            oFSFolderMapping = New FileShareFolderMapping
            ' Rows with a null DocFolderID are skipped. The other columns are converted with CStr
            ' and CInt outside the Try, so a null in any of them throws here.
            If IsDBNull(oDataRow.Item("DocFolderID")) = True Then Continue For
            oFSFolderMapping.DocFolderID = CInt(oDataRow.Item("DocFolderID"))
            oFSFolderMapping.ServerFolderID = CStr(oDataRow.Item("ServerFolderID"))
            oFSFolderMapping.ServerID = CInt(oDataRow.Item("ServerID"))
            oFSFolderMapping.ServerName = CStr(oDataRow.Item("ServerName"))
            oFSFolderMapping.ServerHost = CStr(oDataRow.Item("ServerHost"))
            oFSFolderMapping.ServerType = CStr(oDataRow.Item("ServerType"))
            oFSFolderMapping.ServerTypeID = CInt(oDataRow.Item("ServerTypeID"))
            oFSFolderMapping.ServerCollabMatter = CStr(oDataRow.Item("ServerCollabMatter"))
            oFSFolderMapping.ServerCollabFolder = CStr(oDataRow.Item("ServerCollabFolder"))

            ' Keyed by server ID, so a folder holds at most one mapping per server; a second row
            ' for the same server makes Add throw.
            oFolderMappings.Add(oFSFolderMapping.ServerID, oFSFolderMapping)
        Next

        oTable.Dispose()
        oTable = Nothing

        Return oFolderMappings
    End Function

End Class
