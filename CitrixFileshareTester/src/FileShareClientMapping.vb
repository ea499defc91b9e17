''' <summary>
''' Loads the server folder that each server holds for one client code and saves one back, using SQL
''' fetched by name from ResCode and run through DBCode. Only GetFileShareClientMappings sets the
''' private client code and server ID, so a New instance saves Nothing and 0 for them.
''' </summary>
Public Class FileShareClientMapping
    Private msClientCode As String
    Private mnServerID As Integer
    Public Property ServerFolderID() As String

    Public Function Save() As Boolean
        Dim sSQL As String
        Dim oParams(2) As String

        Try
            oParams(0) = msClientCode
            oParams(1) = mnServerID.ToString
            oParams(2) = ServerFolderID
            sSQL = ResCode.GetSQLStatement("FileSharingSaveClientFolder", oParams)
            ' The Boolean from this call is not read, so Save returns True whenever nothing throws
            ' here.
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("FileShareClientMapping.Save", ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function GetFileShareClientMappings(sClientCode As String) As Dictionary(Of Integer, FileShareClientMapping)
        Dim oFSClientMapping As FileShareClientMapping
        Dim oClientMappings As New Dictionary(Of Integer, FileShareClientMapping)
        Dim oTable As DataTable = Nothing
        Dim oDataRow As DataRow

        Dim sSQL As String
        Dim oParams(0) As String

        Try
            oParams(0) = sClientCode
            sSQL = ResCode.GetSQLStatement("FileSharingGetClientFolder", oParams)

            ' When DBCode returns Nothing, .Tables(0) throws, and the Catch hands back the empty
            ' dictionary.
            oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch ex As Exception
            WriteEventLogError("FileShareClientMapping.GetFileShareClientMappings", ex)
            Return oClientMappings
        End Try

        If oTable Is Nothing Then Return oClientMappings

        For Each oDataRow In oTable.Rows
            oFSClientMapping = New FileShareClientMapping
            ' Only a null ServerID skips the row; a DBNull ServerFolderID makes CStr throw, which
            ' is not caught here.
            If IsDBNull(oDataRow.Item("ServerID")) = True Then Continue For
            oFSClientMapping.msClientCode = sClientCode
            oFSClientMapping.mnServerID = CInt(oDataRow.Item("ServerID"))
            oFSClientMapping.ServerFolderID = CStr(oDataRow.Item("ServerFolderID"))

            ' The key is the server ID; a repeated ServerID makes Add throw, and that reaches the
            ' caller.
            oClientMappings.Add(oFSClientMapping.mnServerID, oFSClientMapping)
        Next

        oTable.Dispose()
        oTable = Nothing

        Return oClientMappings
    End Function

End Class
