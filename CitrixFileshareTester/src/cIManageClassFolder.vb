''' <summary>
''' Loads class and folder name pairs from a SQL statement fetched by key and returns them as a list
''' of instances of this type, one per result row.
''' </summary>
Public Class cIManageClassFolder
    Public Property IManageClass() As String
    Public Property IManageFolder() As String
    ''' <summary>
    ''' Always returns a list, empty rather than Nothing when the statement lookup or query throws,
    ''' the result has no table, or either column is missing. Only the first table is read, and a
    ''' DBNull cell becomes an empty string through ToString.
    ''' </summary>
    Public Shared Function ListIManageClassFolders() As List(Of cIManageClassFolder)
        Dim dsClasses As DataSet = Nothing
        Dim listClasses As New List(Of cIManageClassFolder)
        Dim sSQL As String
        Dim oClass As cIManageClassFolder
        Dim drRow As DataRow

        Try
            sSQL = ResCode.GetSQLStatement("ListIManageClassFolders")
            dsClasses = DBCode.FillDataSetFromSQLStatement(sSQL)
        Catch
        End Try

        If Not dsClasses Is Nothing Then
            If Not dsClasses.Tables Is Nothing Then
                If dsClasses.Tables.Count > 0 Then
                    If Not dsClasses.Tables(0).Columns Is Nothing Then
                        If (dsClasses.Tables(0).Columns.Contains("IManageClass") AndAlso dsClasses.Tables(0).Columns.Contains("IManageFolder")) Then
                            If Not dsClasses.Tables(0).Rows Is Nothing Then
                                If dsClasses.Tables(0).Rows.Count > 0 Then
                                    For Each drRow In dsClasses.Tables(0).Rows
                                        oClass = New cIManageClassFolder()
                                        oClass.IManageClass = drRow.Item("IManageClass").ToString()
                                        oClass.IManageFolder = drRow.Item("IManageFolder").ToString()
                                        listClasses.Add(oClass)
                                    Next

                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Try
                ' The DataSet is disposed once its rows have been copied into plain objects that
                ' hold only strings.
                dsClasses.Dispose()
            Catch
            End Try
            dsClasses = Nothing
        End If
        Return listClasses
    End Function

End Class
