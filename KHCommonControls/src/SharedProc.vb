' Loads every named setting once, through a stored procedure, into a shared dictionary and serves
' them by key, returning an empty string when loading or lookup fails. Writing a setting runs a
' second stored procedure and then updates that dictionary, loading it first if needed. A fee
' earner label is read from the settings with a default, and two short abbreviations derived from
' it are cached in shared fields. Setting the label clears those abbreviations so they are rebuilt
' from the new text. ResetSettings drops the dictionary so the next read reloads it.
Imports System.Data.OleDb

''' <summary>
''' Gives instance access to the shared slash abbreviation, which SharedProc computes and caches.
''' </summary>
Public Class OptionalComponentSettings
    Public ReadOnly Property FSlashELabel() As String
        Get
            Return SharedProc.FSlashELabel
        End Get
   End Property
End Class
Public Class SharedProc
    ''' <summary>
    ''' Nothing means not loaded yet; every failed or empty load leaves it Nothing, so the next
    ''' lookup retries the load.
    ''' </summary>
    Private Shared mcolSettings As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Cached label fields; Nothing or empty makes the matching property recompute on its next
    ''' read.
    ''' </summary>
    Private Shared msFeeEarnerLabel As String
    Private Shared msFSlashELabel As String
    Private Shared msFELabel As String
    ''' <summary>
    ''' The first read caches either the stored setting or the default, so a later settings reload
    ''' does not change it; only the setter does.
    ''' </summary>
    Public Shared Property FeeEarnerLabel As String
        Get
            If Not String.IsNullOrEmpty(msFeeEarnerLabel) Then
                Return msFeeEarnerLabel
            End If
            Dim sFELabel As String = String.Empty
            Try
                sFELabel = SharedProc.GetConfigurationSetting("FeeEarnerLabel")
            Catch ex As Exception

            End Try

            If String.IsNullOrEmpty(sFELabel) Then
                msFeeEarnerLabel = "Fee Earner"
            Else
                msFeeEarnerLabel = sFELabel
            End If

            Return msFeeEarnerLabel
        End Get
        Set(value As String)
            ' Nothing or empty values are ignored: no field changes and nothing is stored.
            If Not String.IsNullOrEmpty(value) Then
                msFeeEarnerLabel = value
                ' The abbreviations are made again from the new label.
                msFELabel = Nothing
                msFSlashELabel = Nothing
                ' The label and cleared abbreviations are already in place if this write throws,
                ' or is skipped because settings could not be loaded.
                SetConfigurationSetting("FeeEarnerLabel", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Two-letter abbreviation of the fee earner label. For example, "Fee Earner" gives "FE" and
    ''' "Partner" gives "Pa".
    ''' </summary>
    Public Shared ReadOnly Property FELabel() As String
        Get
            If Not String.IsNullOrEmpty(msFELabel) Then
                Return msFELabel
            End If
            Dim sFeeEarnerLabel As String = String.Empty
            Try
                ' Reading the property also fills msFeeEarnerLabel, which the branches below take
                ' their characters from.
                sFeeEarnerLabel = SharedProc.FeeEarnerLabel.Trim
            Catch ex As Exception

            End Try
            ' A label shorter than two characters is used unchanged.
            If sFeeEarnerLabel.Length < 2 Then
                msFELabel = msFeeEarnerLabel
            ElseIf sFeeEarnerLabel.IndexOf(" ") < 0 Then
                msFELabel = msFeeEarnerLabel.Substring(0, 2)
            Else
                ' First letter of the label plus the letter after its first space, both
                ' upper-cased. For example, "client handler" gives "CH".
                msFELabel = _
                    msFeeEarnerLabel.Substring(0, 1).ToUpper _
                    & msFeeEarnerLabel.Substring(msFeeEarnerLabel.IndexOf(" ") + 1, 1).ToUpper
            End If
            Return msFELabel
        End Get
    End Property
    ''' <summary>
    ''' Slash abbreviation of the fee earner label. For example, "Fee Earner" gives "F/e" and
    ''' "Solicitor" gives "Sol"; labels under three characters are used unchanged.
    ''' </summary>
    Public Shared ReadOnly Property FSlashELabel() As String
        Get
            If Not String.IsNullOrEmpty(msFSlashELabel) Then
                Return msFSlashELabel
            End If
            Dim sFeeEarnerLabel As String = String.Empty
            Try
                sFeeEarnerLabel = SharedProc.FeeEarnerLabel.Trim
            Catch ex As Exception
            End Try
            If sFeeEarnerLabel.Length < 3 Then
                msFSlashELabel = msFeeEarnerLabel
            ElseIf sFeeEarnerLabel.IndexOf(" ") < 0 Then
                msFSlashELabel = msFeeEarnerLabel.Substring(0, 3)
            Else
                msFSlashELabel = _
                    msFeeEarnerLabel.Substring(0, 1).ToUpper _
                    & "/" _
                    & msFeeEarnerLabel.Substring(msFeeEarnerLabel.IndexOf(" ") + 1, 1).ToLower
            End If
            Return msFSlashELabel
        End Get
    End Property
    ''' <summary>
    ''' Each early return below closes and disposes the data object without setting the cache. The
    ''' caller cannot tell a missing key from a stored empty value.
    ''' </summary>
    Public Shared Function GetConfigurationSetting(ByVal sName As String) As String
        If mcolSettings Is Nothing Then
            Dim khData As GalvoNix.KHData = Nothing
            Try
                khData = New GalvoNix.KHData
            Catch ex As Exception
                Return String.Empty
            End Try

            If khData IsNot Nothing Then
                Dim settingsDataTable As DataTable = Nothing
                Try
                    settingsDataTable = khData.FillDataSetWithoutTransaction("[dbo].[spGetSettings]", True).Tables(0)
                Catch ex As Exception
                    Try
                        khData.CloseConnection()
                    Catch
                    End Try
                    Try
                        khData.Dispose()
                    Catch
                    End Try
                    khData = Nothing
                    Return String.Empty
                End Try
                If settingsDataTable Is Nothing Then
                    ' no data for you
                    Try
                        khData.CloseConnection()
                    Catch
                    End Try
                    Try
                        khData.Dispose()
                    Catch
                    End Try
                    khData = Nothing
                    Return String.Empty
                ElseIf settingsDataTable.Rows.Count = 0 Then
                    Try
                        settingsDataTable.Dispose()
                    Catch
                    End Try
                    settingsDataTable = Nothing
                    Try
                        khData.CloseConnection()
                    Catch
                    End Try
                    Try
                        khData.Dispose()
                    Catch
                    End Try
                    khData = Nothing
                    Return String.Empty
                Else
                    ' Dictionary.Add throws on a repeated KeyName; that exception leaves this
                    ' method with the cache already assigned and partly filled.
                    mcolSettings = New Dictionary(Of String, String)
                    For Each dr As DataRow In settingsDataTable.Rows
                        Dim sKeyName As String = ""
                        ' DBNull maps to an empty string. Rows with an empty key are skipped,
                        ' while empty values are kept.
                        If IsDBNull(dr.Item("KeyName")) Then
                            sKeyName = ""
                        Else
                            sKeyName = CType(dr.Item("KeyName"), String)
                        End If
                        Dim sKeyValue As String = ""
                        If IsDBNull(dr.Item("KeyValue")) Then
                            sKeyValue = ""
                        Else
                            sKeyValue = CType(dr.Item("KeyValue"), String)
                        End If
                        If Not String.IsNullOrEmpty(sKeyName) Then
                            mcolSettings.Add(sKeyName, sKeyValue)
                        End If
                    Next
                End If
            End If
            ' Only the successful load reaches here, so the connection is closed after the rows
            ' are copied.
            If khData IsNot Nothing Then
                Try
                    khData.CloseConnection()
                Catch 
                End Try
                Try
                    khData.Dispose()
                Catch 
                End Try
                khData = Nothing
            End If
        End If
        If mcolSettings Is Nothing Then
            Return String.Empty
        ElseIf mcolSettings.ContainsKey(sName) Then
            Return mcolSettings.Item(sName)
        Else
            Return String.Empty
        End If
    End Function
    Public Shared Sub SetConfigurationSetting(ByVal sKeyName As String, ByVal sKeyValue As String)
        If mcolSettings Is Nothing Then
            ' Loads the cache so the write below can update it. If loading fails, nothing is
            ' written.
            SharedProc.GetConfigurationSetting(sKeyName)
        End If
        If mcolSettings Is Nothing Then
            Return
        End If

        Dim khData As New GalvoNix.KHData
        Dim params As OleDb.OleDbParameter() = Nothing
        ' ReDim with upper bound 1 gives two slots, for the key and the value.
        ReDim params(1)
        params(0) = New OleDbParameter("@KeyName", sKeyName)
        params(1) = New OleDbParameter("@KeyValue", sKeyValue)
        Try
            khData.ExecuteNonQuery("[dbo].[ky_NETSetSettings]", params, True)
            ' The cache changes only after the stored procedure returns without throwing. Any
            ' exception still propagates after Finally disposes the data object.
            If mcolSettings.ContainsKey(sKeyName) Then
                mcolSettings.Item(sKeyName) = sKeyValue
            Else
                mcolSettings.Add(sKeyName, sKeyValue)
            End If
        Finally
            khData.Dispose()
            khData = Nothing
        End Try
    End Sub
    Public Shared Sub ResetSettings()
        ' Only the dictionary is cleared; the cached label fields keep their values.
        mcolSettings = Nothing
    End Sub
End Class
