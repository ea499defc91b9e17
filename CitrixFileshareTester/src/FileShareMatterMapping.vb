''' <summary>
''' Loads the server name and server folder that each server holds for one matter code, keyed by
''' server ID, and writes a folder back through "FileSharingSaveMatterFolder". The private matter
''' code and server ID are set only by GetFileShareMatterMappings, so only instances it returned
''' carry them into Save. ServerName is read but not saved.
''' </summary>
Public Class FileShareMatterMapping
    Private msMatterCode As String
    Private mnServerID As Integer
    Public Property ServerName() As String
    Public Property ServerFolderID() As String

    Public Function Save() As Boolean
        Dim sSQL As String
        Dim oParams(2) As String

        Try
            oParams(0) = msMatterCode
            oParams(1) = mnServerID.ToString
            oParams(2) = ServerFolderID
            sSQL = ResCode.GetSQLStatement("FileSharingSaveMatterFolder", oParams)
            ' Save returns True whenever no exception is thrown here, because the Boolean from
            ' this call is not read.
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("FileShareMatterMapping.Save", ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function GetFileShareMatterMappings(sMatterCode As String) As Dictionary(Of Integer, FileShareMatterMapping)
        Dim oFSMatterMapping As FileShareMatterMapping
        Dim oMatterMappings As New Dictionary(Of Integer, FileShareMatterMapping)
        Dim oTable As DataTable = Nothing
        Dim oDataRow As DataRow

        Dim sSQL As String
        Dim oParams(0) As String

        Try
            oParams(0) = sMatterCode
            sSQL = ResCode.GetSQLStatement("FileSharingGetMatterFolder", oParams)

            ' A failed fill returns Nothing, and .Tables(0) then throws into the Catch, giving an
            ' empty dictionary.
            oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch ex As Exception
            WriteEventLogError("FileShareMatterMapping.GetFileShareMatterMappings", ex)
            Return oMatterMappings
        End Try

        If oTable Is Nothing Then Return oMatterMappings

        For Each oDataRow In oTable.Rows
            oFSMatterMapping = New FileShareMatterMapping
            ' Rows without a ServerID are skipped; a DBNull ServerName or ServerFolderID makes
            ' CStr throw, uncaught here.
            If IsDBNull(oDataRow.Item("ServerID")) = True Then Continue For
            oFSMatterMapping.msMatterCode = sMatterCode
            oFSMatterMapping.mnServerID = CInt(oDataRow.Item("ServerID"))
            oFSMatterMapping.ServerName = CStr(oDataRow.Item("ServerName"))
            oFSMatterMapping.ServerFolderID = CStr(oDataRow.Item("ServerFolderID"))

            ' A second row with the same ServerID makes Add throw, and that exception reaches the
            ' caller.
            oMatterMappings.Add(oFSMatterMapping.mnServerID, oFSMatterMapping)
        Next

        oTable.Dispose()
        oTable = Nothing

        Return oMatterMappings
    End Function

End Class
