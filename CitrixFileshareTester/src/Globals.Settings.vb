' Reads configuration key/value pairs from the database once into a shared dictionary and answers
' lookups from it, returning "" for any key not found. GetConfigurationSetting loads the
' dictionary on first use. SetConfigurationSetting forces that load first, then writes to the
' database and updates the cached copy. The cache is created only when the query returns rows, so
' until then each lookup runs the query again.
Partial Public Class Globals

    Private Shared mcolSettings As Dictionary(Of String, String) = Nothing

    Public Shared Function GetConfigurationSetting(ByVal sName As String) As String
        If (mcolSettings Is Nothing) Then
            ' We have not yet loaded the settings from the Database
            Dim oDT As DataTable = Nothing
            Try
                Dim sSQL As String = ResCode.GetSQLStatement("GetConfigurationSettings")
                oDT = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
            Catch ex As Exception
                Return GetDefaultConfigurationSetting(sName)
            End Try
            ' A Nothing table returns "" without creating the cache, so the query runs again on
            ' the next call.
            If (oDT Is Nothing) Then Return ""
            If (oDT.Rows.Count = 0) Then
                oDT.Dispose()
                oDT = Nothing
                Return GetDefaultConfigurationSetting(sName)
            End If
            Dim sKeyName As String
            Dim sKeyValue As String
            mcolSettings = New Dictionary(Of String, String)
            For Each oDR As DataRow In oDT.Rows
                ' A DBNull name or value reads as "".
                If (IsDBNull(oDR("KeyName"))) Then
                    sKeyName = ""
                Else
                    sKeyName = CType(oDR("KeyName"), String)
                End If
                If (IsDBNull(oDR("KeyValue"))) Then
                    sKeyValue = ""
                Else
                    sKeyValue = CType(oDR("KeyValue"), String)
                End If
                ' Blank names are skipped. A repeated KeyName makes Add throw out of the method,
                ' which leaves the cache created but only partly filled.
                If (String.IsNullOrEmpty(sKeyName) = False) Then
                    mcolSettings.Add(sKeyName, sKeyValue)
                End If
            Next

        End If
        If mcolSettings Is Nothing Then Return GetDefaultConfigurationSetting(sName)
        If mcolSettings.ContainsKey(sName) = True Then
            Return mcolSettings.Item(sName)
        End If
        Return GetDefaultConfigurationSetting(sName)
    End Function


    Private Shared Function GetDefaultConfigurationSetting(ByVal sName As String) As String
        Return ""
    End Function

    Public Shared Sub SetConfigurationSetting(ByVal sKeyName As String, ByVal sKeyValue As String)
        If (mcolSettings Is Nothing) Then
            ' Ensure we have loaded our current values
            GetConfigurationSetting(sKeyName)
        End If
        ' When no settings rows exist, the cache is never created, so this write is skipped
        ' entirely.
        If (mcolSettings Is Nothing) Then Exit Sub
        Dim sSQL As String = ResCode.GetSQLStatement("SetSettings", sKeyName, sKeyValue)
        ' The database write happens first, so if it throws, the cached value is not changed.
        DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        If (mcolSettings.ContainsKey(sKeyName) = True) Then
            mcolSettings.Item(sKeyName) = sKeyValue
        Else
            mcolSettings.Add(sKeyName, sKeyValue)
        End If
    End Sub

End Class
