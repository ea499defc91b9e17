''' <summary>
''' Holds one file-share server's settings and its root server folder. GetFileShareServer fills them
''' from two named statements that share the server ID parameter: the first gives the server fields,
''' the second ServerFolderID. SaveRootFolder writes the folder back. A missing server gives
''' Nothing, but a failed or empty root folder lookup still returns the server.
''' </summary>
Public Class FileShareRootFolder
    Public Property ServerID() As Integer
    Public Property ServerName() As String
    Public Property SiteID() As String
    Public Property ServerCollabMatter() As String
    Public Property ServerDocFolderID() As Integer

    Public Property ServerFolderID() As String

    Public Function SaveRootFolder() As Boolean
        Dim sSQL As String
        Dim oParams(1) As String

        Try
            oParams(0) = ServerID.ToString
            oParams(1) = ServerFolderID
            ' Only ServerID and ServerFolderID are sent; for server 7 the parameters are "7" and
            ' the folder ID.
            sSQL = ResCode.GetSQLStatement("FileSharingSaveRootFolder", oParams)
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("FileShareRootFolder.SaveRootFolder", ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function GetFileShareServer(nServerID As Integer) As FileShareRootFolder
        Dim oFSRootFolder As FileShareRootFolder
        Dim oTable As DataTable = Nothing
        Dim oDataRow As DataRow

        Dim sSQL As String
        Dim oParams(0) As String

        Try
            ' The same one-element array is reused for the root folder query below.
            oParams(0) = nServerID.ToString
            sSQL = ResCode.GetSQLStatement("FileSharingGetServer", oParams)

            oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch ex As Exception
            WriteEventLogError("FileShareRootFolder.GetFileShareServer", ex)
            Return Nothing
        End Try

        If oTable Is Nothing Then Return Nothing
        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Return Nothing
        End If

        ' Only the first row is read; CStr or CInt on a DBNull in these columns throws outside any
        ' Catch.
        oDataRow = oTable.Rows(0)
        oFSRootFolder = New FileShareRootFolder
        oFSRootFolder.ServerID = nServerID
        oFSRootFolder.ServerName = CStr(oDataRow.Item("ServerName"))
        oFSRootFolder.SiteID = CStr(oDataRow.Item("SiteID"))
        oFSRootFolder.ServerCollabMatter = CStr(oDataRow.Item("ServerCollabMatter"))
        oFSRootFolder.ServerDocFolderID = CInt(oDataRow.Item("ServerDocFolderID"))
        oTable.Dispose()
        oTable = Nothing

        ' A server with no root folder row yet keeps an empty ServerFolderID, which the caller fills.
        oFSRootFolder.ServerFolderID = String.Empty
        Try
            sSQL = ResCode.GetSQLStatement("FileSharingGetRootFolder", oParams)

            ' A Nothing DataSet throws here, so a failed second query returns the server already
            ' filled in.
            oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch ex As Exception
            WriteEventLogError("FileShareRootFolder.GetFileShareServer", ex)
            Return oFSRootFolder
        End Try

        If oTable Is Nothing Then Return oFSRootFolder
        ' With several rows the last row's ServerFolderID is kept.
        For Each oDataRow In oTable.Rows
            oFSRootFolder.ServerFolderID = CStr(oDataRow.Item("ServerFolderID"))
        Next

        oTable.Dispose()
        oTable = Nothing

        Return oFSRootFolder
    End Function

End Class
