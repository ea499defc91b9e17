''' <summary>
''' Reads every folder row for one matter code into a list, using the
''' "FileSharingGetAllMatterFolders" statement from ResCode and DBCode's fill. A failure to build or
''' run the query is logged and gives an empty list.
''' </summary>
Public Class FileShareMatterFolder
    Public Property DocFolderID() As Integer
    Public Property ServerID() As Integer
    Public Property FolderName() As String
    Public Property IsShared() As Boolean

    Public Property ServerFolderID() As String

    Public Shared Function GetFileShareMatterFolders(sMatterCode As String) As List(Of FileShareMatterFolder)
        Dim oFSMatterFolder As FileShareMatterFolder
        Dim oMatterFolders As New List(Of FileShareMatterFolder)
        Dim oTable As DataTable = Nothing
        Dim oDataRow As DataRow

        Dim sSQL As String
        Dim oParams(0) As String

        Try
            oParams(0) = sMatterCode
            sSQL = ResCode.GetSQLStatement("FileSharingGetAllMatterFolders", oParams)

            ' A Nothing DataSet makes .Tables(0) throw, so that case also ends in the Catch.
            oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
        Catch ex As Exception
            WriteEventLogError("FileShareMatterFolder.GetFileShareMatterFolders", ex)
            Return oMatterFolders
        End Try

        If oTable Is Nothing Then Return oMatterFolders

        For Each oDataRow In oTable.Rows
            oFSMatterFolder = New FileShareMatterFolder
            ' Only a null DocFolderID skips the row; a DBNull in the other four columns makes its
            ' conversion throw, uncaught here.
            If IsDBNull(oDataRow.Item("DocFolderID")) = True Then Continue For
            oFSMatterFolder.DocFolderID = CInt(oDataRow.Item("DocFolderID"))
            oFSMatterFolder.ServerID = CInt(oDataRow.Item("ServerID"))
            oFSMatterFolder.FolderName = CStr(oDataRow.Item("FolderName"))
            oFSMatterFolder.IsShared = CBool(oDataRow.Item("IsShared"))
            oFSMatterFolder.ServerFolderID = CStr(oDataRow.Item("ServerFolderID"))

            ' A list keeps repeated rows, unlike the dictionaries keyed by server ID in the
            ' mapping classes.
            oMatterFolders.Add(oFSMatterFolder)
        Next

        oTable.Dispose()
        oTable = Nothing

        Return oMatterFolders
    End Function

End Class
