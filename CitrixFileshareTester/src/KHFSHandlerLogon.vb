Imports KHFileShare
Public Class KHFSHandlerLogon

#Region "Variables"
    ''' <summary>
    ''' Cache of handler logons: the outer key is the doc folder ID and the inner key is the server
    ''' ID. It is filled by GetKHFSHandlerLogons and replaced by HardReset.
    ''' </summary>
    Private Shared moKHFSHandlerLogons As New Dictionary(Of Integer, Dictionary(Of Integer, KHFSHandlerLogon))

#End Region


#Region "Public Properties"
    Public Property ServerID() As Integer
    Public Property ServerName() As String
    Public Property Server() As String
    Public Property PersonalCredentials() As Boolean
    Public Property ServerTypeID() As Integer
    Public Property ServerType() As String

    Public Property ServerCollabMatter() As String
    Public Property ServerCollabFolder() As String

    Public Property SiteID() As String
    Public Property Domain() As String
    Public Property ProxyType() As KHFileShare.KHFileShareInterfaces.ProxyTypes
    Public Property ProxyServer As String = String.Empty
    Public Property ProxyPort As Integer = 0

    ''' <summary>
    ''' Each secret below is held twice, plain and encrypted, and each setter updates both fields.
    ''' Setting the plain value encrypts it, and setting the encrypted value decrypts it.
    ''' </summary>
    Private msClientID As String
    Private msEncryptedClientID As String
    Public Property EncryptedClientID() As String
        Get
            Return msEncryptedClientID
        End Get
        Set(value As String)
            ' If decryption fails, the error is logged and both fields become empty, so a bad
            ' stored value yields empty credentials instead of an exception.
            Try
                msClientID = Encryption.Decrypt(value)
                msEncryptedClientID = value
            Catch ex As Exception
                WriteEventLogError("Could not perform decryption", ex)
                msEncryptedClientID = String.Empty
                msClientID = String.Empty
            End Try
        End Set
    End Property

    Public Property ClientID() As String
        Get
            Return msClientID
        End Get
        Set(value As String)
            msClientID = value
            ' Encrypting on each set keeps ClientID and EncryptedClientID describing the same
            ' value.
            msEncryptedClientID = Encryption.Encrypt(value)
        End Set
    End Property

    Private msClientSecret As String
    Private msEncryptedClientSecret As String
    Public Property EncryptedClientSecret() As String
        Get
            Return msEncryptedClientSecret
        End Get
        Set(value As String)
            Try
                ' Same rule as the client ID: a failed decryption empties both secret fields.
                msClientSecret = Encryption.Decrypt(value)
                msEncryptedClientSecret = value
            Catch ex As Exception
                WriteEventLogError("Could not perform decryption", ex)
                msEncryptedClientSecret = String.Empty
                msClientSecret = String.Empty
            End Try
        End Set
    End Property

    Public Property ClientSecret() As String
        Get
            Return msClientSecret
        End Get
        Set(value As String)
            msClientSecret = value
            msEncryptedClientSecret = Encryption.Encrypt(value)
        End Set
    End Property

    Private msUserID As String
    Private msEncryptedUserID As String
    Public Property EncryptedUserID() As String
        Get
            Return msEncryptedUserID
        End Get
        Set(value As String)
            Try
                ' Same rule: a failed decryption empties both user ID fields.
                msUserID = Encryption.Decrypt(value)
                msEncryptedUserID = value
            Catch ex As Exception
                WriteEventLogError("Could not perform decryption", ex)
                msEncryptedUserID = String.Empty
                msUserID = String.Empty
            End Try
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return msUserID
        End Get
        Set(value As String)
            msUserID = value
            msEncryptedUserID = Encryption.Encrypt(value)
        End Set
    End Property

    Private msPassword As String
    Private msEncryptedPassword As String
    Public Property EncryptedPassword() As String
        Get
            Return msEncryptedPassword
        End Get
        Set(value As String)
            Try
                ' Same rule: a failed decryption empties both password fields.
                msPassword = Encryption.Decrypt(value)
                msEncryptedPassword = value
            Catch ex As Exception
                WriteEventLogError("Could not perform decryption", ex)
                msEncryptedPassword = String.Empty
                msPassword = String.Empty
            End Try
        End Set
    End Property

    Public Property Password() As String
        Get
            Return msPassword
        End Get
        Set(value As String)
            msPassword = value
            msEncryptedPassword = Encryption.Encrypt(value)
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Drops all cached logons, so every doc folder is queried and logged in again on its next
    ''' request.
    ''' </summary>
    Public Shared Sub HardReset()
        moKHFSHandlerLogons = New Dictionary(Of Integer, Dictionary(Of Integer, KHFSHandlerLogon))
    End Sub
    ''' <summary>
    ''' Returns the cached server logons for a doc folder, or builds them by querying the handler
    ''' connections, opening a disconnected file share for each row and logging it in. The result is
    ''' Nothing when a login fails, and an empty dictionary when the query fails or finds no rows.
    ''' </summary>
    Public Shared Function GetKHFSHandlerLogons(nDocFolderID As Integer) As Dictionary(Of Integer, KHFSHandlerLogon)
        If moKHFSHandlerLogons.ContainsKey(nDocFolderID) = True Then
            Return moKHFSHandlerLogons(nDocFolderID)
        Else
            Dim oKHFSHandlerLogons As New Dictionary(Of Integer, KHFSHandlerLogon)
            ' The empty dictionary is cached before it is filled, and rows are added to that
            ' cached instance. When the query returns no rows, the empty entry stays cached and
            ' later calls return it without querying again.
            moKHFSHandlerLogons.Add(nDocFolderID, oKHFSHandlerLogons)

            Dim oTable As DataTable = Nothing
            Dim oDataRow As DataRow
            Dim sSQL As String

            Dim oParams(1) As String

            Try
                oParams(0) = "ADM"
                oParams(1) = nDocFolderID.ToString
                sSQL = ResCode.GetSQLStatement("FileSharingHandlerConnections", oParams)

                oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
            Catch ex As Exception
                WriteEventLogError("KHFSHandlerLogon.GetKHFSHandlerLogons", ex)
                ' A failed query removes the placeholder, so the next call goes back to the
                ' database.
                moKHFSHandlerLogons.Remove(nDocFolderID)
                Return oKHFSHandlerLogons
            End Try

            If oTable Is Nothing Then Return oKHFSHandlerLogons
            If oTable.Rows.Count = 0 Then
                oTable.Dispose()
                oTable = Nothing
                Return oKHFSHandlerLogons
            End If

            For Each oDataRow In oTable.Rows
                Dim oKHFSHandler As New KHFSHandlerLogon
                ' Rows with a null ServerID are skipped.
                If IsDBNull(oDataRow.Item("ServerID")) = True Then Continue For
                oKHFSHandler.ServerID = CInt(oDataRow.Item("ServerID"))
                oKHFSHandler.ServerName = CStr(oDataRow.Item("ServerName"))
                oKHFSHandler.SiteID = CStr(oDataRow.Item("SiteID"))
                oKHFSHandler.Server = CStr(oDataRow.Item("Server"))
                ' PersonalCredentials is set to True for every row loaded here.
                oKHFSHandler.PersonalCredentials = True
                oKHFSHandler.ServerTypeID = CInt(oDataRow.Item("ServerTypeID"))
                oKHFSHandler.ServerType = CStr(oDataRow.Item("ServerType"))
                ' Assigning the encrypted columns decrypts them at once, so UserID, Password,
                ' ClientID and ClientSecret hold plain values before the file share is built
                ' below.
                oKHFSHandler.EncryptedUserID = CStr(oDataRow.Item("UserID"))
                oKHFSHandler.EncryptedPassword = CStr(oDataRow.Item("Password"))
                oKHFSHandler.ServerCollabMatter = CStr(oDataRow.Item("CollabMatter"))
                oKHFSHandler.ServerCollabFolder = CStr(oDataRow.Item("CollabFolder"))
                oKHFSHandler.EncryptedClientID = CStr(oDataRow.Item("ClientID"))
                oKHFSHandler.EncryptedClientSecret = CStr(oDataRow.Item("ClientSecret"))
                oKHFSHandler.Domain = CStr(oDataRow.Item("Domain"))

                ' ProxyType column: 1 means automatic, and 2 means manual with the row's server
                ' and port. Any other value turns the proxy off and clears the server and port.
                Select Case oDataRow.Item("ProxyType")
                    Case 1
                        oKHFSHandler.ProxyType = KHFileShareInterfaces.ProxyTypes.Automatic
                        oKHFSHandler.ProxyServer = String.Empty
                        oKHFSHandler.ProxyPort = 0
                    Case 2
                        oKHFSHandler.ProxyType = KHFileShareInterfaces.ProxyTypes.Manual
                        oKHFSHandler.ProxyServer = CStr(oDataRow.Item("ProxyServer"))
                        oKHFSHandler.ProxyPort = CInt(oDataRow.Item("ProxyPort"))
                    Case Else
                        oKHFSHandler.ProxyType = KHFileShareInterfaces.ProxyTypes.Disabled
                        oKHFSHandler.ProxyServer = String.Empty
                        oKHFSHandler.ProxyPort = 0
                End Select

                Dim oNewFS As KHFileShare.FileShare = Nothing
                ' A thrown error and a Nothing result are logged separately. In either case the
                ' row is left out of the returned dictionary.
                Try
                    oNewFS = FileShareHandler.GetDisconnectedFileShare(oKHFSHandler.Server, oKHFSHandler.Domain, oKHFSHandler.ServerName, oKHFSHandler.ServerType, oKHFSHandler.ServerTypeID, oKHFSHandler.SiteID, oKHFSHandler.ClientID, oKHFSHandler.ClientSecret)
                Catch ex As Exception
                    WriteEventLogError("Could not get disconnected fileshare" & vbNewLine & oKHFSHandler.Server & vbNewLine & oKHFSHandler.Domain & vbNewLine & oKHFSHandler.ServerName & vbNewLine & oKHFSHandler.ServerType, ex)
                End Try
                If oNewFS Is Nothing Then
                    WriteEventLogEntry("Could not get disconnected fileshare (no error raised)" & vbNewLine & oKHFSHandler.Server & vbNewLine & oKHFSHandler.Domain & vbNewLine & oKHFSHandler.ServerName & vbNewLine & oKHFSHandler.ServerType, EventLogEntryType.Error)
                End If
                ' The plain credentials and proxy settings are copied to the connection before
                ' Login. When the share has no connection object, no login is attempted and the
                ' logon is still kept.
                If oNewFS IsNot Nothing AndAlso oNewFS.FileShareConnection IsNot Nothing Then
                    oNewFS.FileShareConnection.ClientID = oKHFSHandler.ClientID
                    oNewFS.FileShareConnection.ClientSecret = oKHFSHandler.ClientSecret
                    oNewFS.FileShareConnection.SiteID = oKHFSHandler.SiteID
                    oNewFS.FileShareConnection.Hostname = oKHFSHandler.Server
                    oNewFS.FileShareConnection.Username = oKHFSHandler.UserID
                    oNewFS.FileShareConnection.Password = oKHFSHandler.Password
                    oNewFS.FileShareConnection.ProxyType = oKHFSHandler.ProxyType
                    oNewFS.FileShareConnection.ProxyServer = oKHFSHandler.ProxyServer
                    oNewFS.FileShareConnection.ProxyPort = oKHFSHandler.ProxyPort

                    ' One failed login abandons the whole folder: its cache entry is removed, the
                    ' share is dropped from FileShareHandler.FileShares by name with any error
                    ' ignored, and Nothing is returned. Callers must therefore check for Nothing
                    ' as well as for an empty dictionary.
                    If oNewFS.FileShareConnection.Login() = False Then
                        moKHFSHandlerLogons.Remove(nDocFolderID)
                        If String.IsNullOrEmpty(oNewFS.FileShareName) = False Then
                            Try
                                If FileShareHandler.FileShares.ContainsKey(oNewFS.FileShareName) = True Then
                                    FileShareHandler.FileShares.Remove(oNewFS.FileShareName)
                                End If
                            Catch
                            End Try
                        End If
                        Return Nothing
                    End If
                End If

                ' Only rows whose file share was created are added, keyed by ServerID; a repeated
                ' ServerID makes Add throw.
                If oNewFS IsNot Nothing Then oKHFSHandlerLogons.Add(oKHFSHandler.ServerID, oKHFSHandler)
            Next

            oTable.Dispose()
            oTable = Nothing

            Return oKHFSHandlerLogons

        End If
    End Function
    ''' <summary>
    ''' Answers True from the cache when the folder has at least one logon. Otherwise it runs the
    ''' same connection query and returns True if any row comes back. This path neither fills the
    ''' cache nor attempts a login, so True does not mean GetKHFSHandlerLogons will succeed.
    ''' </summary>
    Public Shared Function AreThereKHFSHandlerLogons(nDocFolderID As Integer) As Boolean
        ' A cached but empty entry still falls through to the database query.
        If moKHFSHandlerLogons Is Nothing = False AndAlso moKHFSHandlerLogons.ContainsKey(nDocFolderID) = True AndAlso moKHFSHandlerLogons(nDocFolderID).Count > 0 Then
            Return True
        Else
            Dim oTable As DataTable = Nothing
            Dim sSQL As String

            Dim oParams(1) As String

            Try
                oParams(0) = "ADM"
                oParams(1) = nDocFolderID.ToString
                sSQL = ResCode.GetSQLStatement("FileSharingHandlerConnections", oParams)

                oTable = DBCode.FillDataSetFromSQLStatement(sSQL).Tables(0)
            Catch ex As Exception
                WriteEventLogError("KHFSHandlerLogon.AreThereKHFSHandlerLogons", ex)
                Return False
            End Try

            ' A query error, a missing table and zero rows all give False.
            If oTable Is Nothing Then Return False
            If oTable.Rows.Count = 0 Then
                oTable.Dispose()
                oTable = Nothing
                Return False
            End If

            oTable.Dispose()
            oTable = Nothing

            Return True
        End If

    End Function
#End Region

End Class
