' Holds process-wide network security settings and runs directory operations under impersonation.
' Each Boolean option is read once from a configuration setting and cached in a shared Integer,
' where 0 means not yet loaded, 1 means True and 2 means False. Each setter writes the
' configuration first and then updates the cache. The client-document and precedents credentials
' are stored encrypted in configuration and decrypted into shared fields on first read. They are
' exposed publicly only through Get/Set methods that require an encrypted token built from a fixed
' phrase and today's date. The two folder paths come from stored procedures, and the directory
' helpers wrap each System.IO call so that impersonation starts before the call and is disposed
' after it.
Imports System.IO

Partial Public Class NetworkSecurity

#Region "Events"

    ''' <summary>
    ''' These events are Shared, so handlers attach with AddHandler on NetworkSecurity itself and
    ''' need no instance.
    ''' </summary>
    Public Shared Event DocumentAlreadyCheckedOut As DocumentAlreadyCheckedOutEventHandler

    Public Shared Event CannotCheckoutDocumentCreateFolder As CannotCheckoutDocumentCreateFolderEventHandler

    Public Shared Event CannotCheckoutDocumentLocalCopyFail As CannotCheckoutDocumentLocalCopyFailEventHandler

    Public Shared Event LogHandledError As LogHandledErrorEventHandler

    Public Shared Event LogDebugError As LogDebugErrorEventHandler

    Public Shared Event NavigateToOpenDocument As NavigateToOpenDocumentEventHandler

    Public Shared Event StartStopwatch As StartStopwatchEventHandler

    Public Shared Event GetStopwatchMilliseconds As GetStopwatchMillisecondsEventHandler

#End Region

#Region "Tasks"

    Public Shared FastCopyThread As System.Threading.Thread = Nothing

#End Region

#Region "NetworkSecurity Options"

    ''' <summary>
    ''' Cache for UseClientDocumentFolderSecurity: 0 means not read yet, 1 means True and 2 means
    ''' False. The other mn option fields use the same coding.
    ''' </summary>
    Private Shared mnUseClientDocumentFolderSecurity As Integer = 0

    Private Shared mnUseCheckoutFunctionality As Integer = 0


    Private Shared mnAlwaysSaveNewVersion As Integer = 0


#End Region

#Region "Client Documents Security"

    ''' <summary>
    ''' Nothing means not loaded yet. After loading, an empty string means no name is configured.
    ''' The field holds the decrypted full name, which may start with a domain followed by a
    ''' backslash.
    ''' </summary>
    Private Shared msClientDocumentsSecurityUserName As String = Nothing

    Private Shared msClientDocumentsSecurityPassword As String = Nothing

    ''' <summary>
    ''' The user and domain fields are derived from the full user name by the user-name property and
    ''' are never assigned on their own.
    ''' </summary>
    Private Shared msClientDocumentsSecurityUser As String = Nothing

    Private Shared msClientDocumentsSecurityDomain As String = Nothing


    ''' <summary>
    ''' Stays Nothing until the query returns a row, so a failed or empty lookup is tried again on
    ''' the next read.
    ''' </summary>
    Private Shared msSCWPFolder As String = Nothing

#End Region

#Region "Precedents Security"

    Private Shared mnUsePrecedentsFolderSecurity As Integer = 0

    Private Shared msPrecedentsSecurityUserName As String = Nothing

    Private Shared msPrecedentsSecurityPassword As String = Nothing

    Private Shared msPrecedentsSecurityUser As String = Nothing

    Private Shared msPrecedentsSecurityDomain As String = Nothing

    Private Shared msPrecedentsFolder As String = Nothing

#End Region

#Region "Public Functions"

    Public Shared Property AlwaysSaveNewVersion() As Boolean
        Get
            ' Unlike the other options, this one defaults to True: any stored value other than
            ' "False" caches 1.
            If mnAlwaysSaveNewVersion = 0 Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("AlwaysSaveNewVersion")
                If sValue = "False" Then
                    mnAlwaysSaveNewVersion = 2
                Else
                    mnAlwaysSaveNewVersion = 1
                End If
            End If
            If mnAlwaysSaveNewVersion = 2 Then
                Return False
            End If
            Return True
        End Get
        Set(ByVal value As Boolean)
            ' The configuration is written before the cache changes, so the cached value always
            ' matches what was last saved.
            If value Then
                KHCommonControls.SharedProc.SetConfigurationSetting("AlwaysSaveNewVersion", "True")
                mnAlwaysSaveNewVersion = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("AlwaysSaveNewVersion", "False")
                mnAlwaysSaveNewVersion = 2
            End If
        End Set
    End Property

    Public Shared Property UseClientDocumentFolderSecurity() As Boolean
        Get
            ' Only the exact value "True" turns this option on. A missing, empty or other value
            ' caches 2 (False).
            If mnUseClientDocumentFolderSecurity = 0 Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("UseClientDocumentFolderSecurity")
                If sValue = "True" Then
                    mnUseClientDocumentFolderSecurity = 1
                Else
                    mnUseClientDocumentFolderSecurity = 2
                End If
            End If
            If mnUseClientDocumentFolderSecurity = 1 Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseClientDocumentFolderSecurity", "True")
                mnUseClientDocumentFolderSecurity = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseClientDocumentFolderSecurity", "False")
                mnUseClientDocumentFolderSecurity = 2
            End If
        End Set
    End Property

    Public Shared Property UseCheckoutFunctionality() As Boolean
        Get
            If mnUseCheckoutFunctionality = 0 Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("UseCheckoutFunctionality")
                If sValue = "True" Then
                    mnUseCheckoutFunctionality = 1
                Else
                    mnUseCheckoutFunctionality = 2
                End If
            End If
            If mnUseCheckoutFunctionality = 1 Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseCheckoutFunctionality", "True")
                mnUseCheckoutFunctionality = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseCheckoutFunctionality", "False")
                mnUseCheckoutFunctionality = 2
            End If
        End Set
    End Property

    Public Shared Function GetClientDocumentsSecurityUserName(ByVal sValue As String) As String

        ' The token matches only when the caller passes exactly what Encrypt returns here for this
        ' phrase joined to today's date as yyyyMMdd. Because the date comes from Date.Today, a
        ' token built before local midnight stops matching after it.
        If sValue <> Encryption.Encrypt("KHFramework42GetClientDocumentSecurityUserName" & Date.Today.ToString("yyyyMMdd")) Then

            ' A wrong token still gets back an encrypted string, never an exception or Nothing, so
            ' callers cannot tell a refusal from a real name by type.
            Return Encryption.Encrypt("NoClientDocumentSecurityUserNameForYou")

        Else

            Return Encryption.Encrypt(ClientDocumentsSecurityUserName)

        End If

    End Function

    ''' <summary>
    ''' sValue2 carries the new name in encrypted form. Nothing or an empty string clears the stored
    ''' name, and a wrong token leaves everything unchanged with no error.
    ''' </summary>
    Public Shared Sub SetClientDocumentsSecurityUserName(ByVal sValue1 As String, ByVal sValue2 As String)

        If sValue1 = Encryption.Encrypt("KHFramework42SetClientDocumentSecurityUserName" & Date.Today.ToString("yyyyMMdd")) Then

            If String.IsNullOrEmpty(sValue2) Then

                ClientDocumentsSecurityUserName = String.Empty

            Else

                ' The value is decrypted here because the property setter encrypts it again before
                ' writing it to configuration.
                ClientDocumentsSecurityUserName = Encryption.Decrypt(sValue2)

            End If

        Else

            'ignore

        End If

    End Sub

    Friend Shared Property ClientDocumentsSecurityUserName() As String
        Get
            ' Nothing means not loaded yet. Loading also fills the user and domain fields, so
            ' those two are only valid after this getter or the setter has run once.
            If msClientDocumentsSecurityUserName Is Nothing Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("ClientDocumentsSecurityUserName")
                msClientDocumentsSecurityDomain = String.Empty
                msClientDocumentsSecurityUser = String.Empty
                If String.IsNullOrEmpty(sValue) Then
                    msClientDocumentsSecurityUserName = String.Empty
                Else
                    msClientDocumentsSecurityUserName = Encryption.Decrypt(sValue)
                    If msClientDocumentsSecurityUserName.IndexOf("\") < 0 Then
                        msClientDocumentsSecurityUser = msClientDocumentsSecurityUserName
                    Else
                        ' Splits at the first backslash. For example, "CORP\jsmith" gives domain
                        ' "CORP" and user "jsmith", while "a\b\c" gives domain "a" and user "b\c".
                        msClientDocumentsSecurityDomain = msClientDocumentsSecurityUserName.Substring(0, msClientDocumentsSecurityUserName.IndexOf("\"))
                        msClientDocumentsSecurityUser = msClientDocumentsSecurityUserName.Substring(msClientDocumentsSecurityUserName.IndexOf("\") + 1)
                    End If
                End If
            End If
            Return msClientDocumentsSecurityUserName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                KHCommonControls.SharedProc.SetConfigurationSetting("ClientDocumentsSecurityUserName", String.Empty)
                msClientDocumentsSecurityUserName = String.Empty
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("ClientDocumentsSecurityUserName", Encryption.Encrypt(value))
                msClientDocumentsSecurityUserName = value
            End If
            ' The user and domain fields are split again from the new name, the same way the
            ' getter splits a loaded one.
            Dim nSlash As Integer = msClientDocumentsSecurityUserName.IndexOf("\")
            ' With no backslash, nSlash is -1: the domain becomes Substring(0, 0) = "" and the
            ' user becomes Substring(0), the whole name. For "CORP\jsmith", nSlash is 4, so the
            ' domain is "CORP" and the user is "jsmith".
            msClientDocumentsSecurityDomain = msClientDocumentsSecurityUserName.Substring(0, Math.Max(nSlash, 0))
            msClientDocumentsSecurityUser = msClientDocumentsSecurityUserName.Substring(nSlash + 1)
        End Set
    End Property

    ''' <summary>
    ''' Uses the same daily token scheme with its own phrase. On refusal it returns the same fixed
    ''' encrypted string as GetClientDocumentsSecurityUserName.
    ''' </summary>
    Public Shared Function GetClientDocumentsSecurityPassword(ByVal sValue As String) As String

        If sValue <> Encryption.Encrypt("KHFramework42GetClientDocumentSecurityPassword" & Date.Today.ToString("yyyyMMdd")) Then

            Return Encryption.Encrypt("NoClientDocumentSecurityUserNameForYou")

        Else

            Return Encryption.Encrypt(ClientDocumentsSecurityPassword)

        End If

    End Function

    ''' <summary>
    ''' Same contract as SetClientDocumentsSecurityUserName: the value is encrypted, empty clears
    ''' it, and a wrong token is silently ignored.
    ''' </summary>
    Public Shared Sub SetClientDocumentsSecurityPassword(ByVal sValue1 As String, ByVal sValue2 As String)

        If sValue1 = Encryption.Encrypt("KHFramework42SetClientDocumentSecurityPassword" & Date.Today.ToString("yyyyMMdd")) Then

            If String.IsNullOrEmpty(sValue2) Then

                ClientDocumentsSecurityPassword = String.Empty

            Else

                ClientDocumentsSecurityPassword = Encryption.Decrypt(sValue2)

            End If

        Else

            'ignore

        End If

    End Sub

    ''' <summary>
    ''' Loads and caches the same way as the user name, except that the password is not split into
    ''' parts.
    ''' </summary>
    Friend Shared Property ClientDocumentsSecurityPassword() As String
        Get
            If msClientDocumentsSecurityPassword Is Nothing Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("ClientDocumentsSecurityPassword")
                If String.IsNullOrEmpty(sValue) Then
                    msClientDocumentsSecurityPassword = String.Empty
                Else
                    msClientDocumentsSecurityPassword = Encryption.Decrypt(sValue)
                End If
            End If
            Return msClientDocumentsSecurityPassword
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                KHCommonControls.SharedProc.SetConfigurationSetting("ClientDocumentsSecurityPassword", String.Empty)
                msClientDocumentsSecurityPassword = String.Empty
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("ClientDocumentsSecurityPassword", Encryption.Encrypt(value))
                msClientDocumentsSecurityPassword = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading ClientDocumentsSecurityUserName only for its side effect: the first load fills the
    ''' user and domain fields, and the local variable is otherwise unused. Once a load has run, the
    ''' field is never Nothing again, because the getter and the setter both assign it.
    ''' </summary>
    Friend Shared ReadOnly Property ClientDocumentsSecurityUser() As String
        Get
            If msClientDocumentsSecurityUser Is Nothing Then
                Dim sUserName As String = ClientDocumentsSecurityUserName
            End If
            Return msClientDocumentsSecurityUser
        End Get
    End Property

    ''' <summary>
    ''' Loads the same way as ClientDocumentsSecurityUser and returns an empty string when the name
    ''' has no backslash.
    ''' </summary>
    Friend Shared ReadOnly Property ClientDocumentsSecurityDomain() As String
        Get
            If msClientDocumentsSecurityDomain Is Nothing Then
                Dim sUserName As String = ClientDocumentsSecurityUserName
            End If
            Return msClientDocumentsSecurityDomain
        End Get
    End Property

    ''' <summary>
    ''' Read-only and cached for the life of the process after the first successful lookup. It has
    ''' no setter or reset, so a changed folder is picked up only by a new process.
    ''' </summary>
    Public Shared ReadOnly Property SCWPFolder() As String
        Get
            If msSCWPFolder Is Nothing Then
                Dim oData As GalvoNix.KHData = New GalvoNix.KHData()
                Dim ds As System.Data.DataSet = Nothing
                Try
                    ' Only the first row of the first table is read. Any exception here is
                    ' swallowed, and the folder stays Nothing.
                    ds = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetSCWPFolder]", False)
                    If ds IsNot Nothing Then
                        If ds.Tables.Count > 0 Then
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' A DBNull in SCWPFOLDER makes CStr throw. The empty Catch absorbs
                                ' that, so the property returns Nothing and retries on the next
                                ' read.
                                msSCWPFolder = CStr(ds.Tables(0).Rows(0).Item("SCWPFOLDER"))
                            End If
                        End If
                    End If
                Catch
                End Try
                ' Each cleanup step has its own Try, so a failing Dispose or CloseConnection
                ' cannot skip the remaining steps or escape the getter.
                If ds IsNot Nothing Then
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                End If
                If oData IsNot Nothing Then
                    Try
                        oData.CloseConnection()
                    Catch
                    End Try
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                End If
            End If
            Return msSCWPFolder
        End Get
    End Property

    ''' <summary>
    ''' Same tri-state caching as UseClientDocumentFolderSecurity. Only the exact value "True"
    ''' enables it.
    ''' </summary>
    Public Shared Property UsePrecedentsFolderSecurity() As Boolean
        Get
            If mnUsePrecedentsFolderSecurity = 0 Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("UsePrecedentsFolderSecurity")
                If sValue = "True" Then
                    mnUsePrecedentsFolderSecurity = 1
                Else
                    mnUsePrecedentsFolderSecurity = 2
                End If
            End If
            If mnUsePrecedentsFolderSecurity = 1 Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UsePrecedentsFolderSecurity", "True")
                mnUsePrecedentsFolderSecurity = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UsePrecedentsFolderSecurity", "False")
                mnUsePrecedentsFolderSecurity = 2
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same daily-token check as the client-document getters, with a precedents-specific
    ''' phrase and refusal string.
    ''' </summary>
    Public Shared Function GetPrecedentsSecurityUserName(ByVal sValue As String) As String

        If sValue <> Encryption.Encrypt("KHFramework42GetPrecedentsSecurityUserName" & Date.Today.ToString("yyyyMMdd")) Then

            Return Encryption.Encrypt("NoPrecedentsSecurityUserNameForYou")

        Else

            Return Encryption.Encrypt(PrecedentsSecurityUserName)

        End If

    End Function

    ''' <summary>
    ''' The value is encrypted. An empty value clears the stored name, and a wrong token is ignored
    ''' without any error.
    ''' </summary>
    Public Shared Sub SetPrecedentsSecurityUserName(ByVal sValue1 As String, ByVal sValue2 As String)

        If sValue1 = Encryption.Encrypt("KHFramework42SetPrecedentsSecurityUserName" & Date.Today.ToString("yyyyMMdd")) Then

            If String.IsNullOrEmpty(sValue2) Then

                PrecedentsSecurityUserName = String.Empty

            Else

                PrecedentsSecurityUserName = Encryption.Decrypt(sValue2)

            End If

        Else

            'ignore

        End If

    End Sub

    ''' <summary>
    ''' Works like ClientDocumentsSecurityUserName: loading it also fills the precedents user and
    ''' domain fields.
    ''' </summary>
    Friend Shared Property PrecedentsSecurityUserName() As String
        Get
            If msPrecedentsSecurityUserName Is Nothing Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("PrecedentsSecurityUserName")
                msPrecedentsSecurityDomain = String.Empty
                msPrecedentsSecurityUser = String.Empty
                If String.IsNullOrEmpty(sValue) Then
                    msPrecedentsSecurityUserName = String.Empty
                Else
                    msPrecedentsSecurityUserName = Encryption.Decrypt(sValue)
                    If msPrecedentsSecurityUserName.IndexOf("\") < 0 Then
                        msPrecedentsSecurityUser = msPrecedentsSecurityUserName
                    Else
                        ' For example, "LAW\precsvc" gives domain "LAW" and user "precsvc". Only
                        ' the first backslash splits the name.
                        msPrecedentsSecurityDomain = msPrecedentsSecurityUserName.Substring(0, msPrecedentsSecurityUserName.IndexOf("\"))
                        msPrecedentsSecurityUser = msPrecedentsSecurityUserName.Substring(msPrecedentsSecurityUserName.IndexOf("\") + 1)
                    End If
                End If
            End If
            Return msPrecedentsSecurityUserName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                KHCommonControls.SharedProc.SetConfigurationSetting("PrecedentsSecurityUserName", String.Empty)
                msPrecedentsSecurityUserName = String.Empty
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("PrecedentsSecurityUserName", Encryption.Encrypt(value))
                msPrecedentsSecurityUserName = value
            End If
            ' The user and domain fields are split again from the new name, the same way the
            ' getter splits a loaded one.
            Dim nSlash As Integer = msPrecedentsSecurityUserName.IndexOf("\")
            ' Math.Max keeps the Substring length at 0 when there is no backslash, which leaves
            ' the domain empty and puts the whole name in the user field.
            msPrecedentsSecurityDomain = msPrecedentsSecurityUserName.Substring(0, Math.Max(nSlash, 0))
            msPrecedentsSecurityUser = msPrecedentsSecurityUserName.Substring(nSlash + 1)
        End Set
    End Property

    ''' <summary>
    ''' The refusal string here differs from the one GetClientDocumentsSecurityPassword returns.
    ''' </summary>
    Public Shared Function GetPrecedentsSecurityPassword(ByVal sValue As String) As String

        If sValue <> Encryption.Encrypt("KHFramework42GetPrecedentsSecurityPassword" & Date.Today.ToString("yyyyMMdd")) Then

            Return Encryption.Encrypt("NoPrecedentsSecurityPasswordForYou")

        Else

            Return Encryption.Encrypt(PrecedentsSecurityPassword)

        End If

    End Function

    ''' <summary>
    ''' The same contract as the other Set methods applies: the value is encrypted, empty clears it,
    ''' and a wrong token is ignored.
    ''' </summary>
    Public Shared Sub SetPrecedentsSecurityPassword(ByVal sValue1 As String, ByVal sValue2 As String)

        If sValue1 = Encryption.Encrypt("KHFramework42SetPrecedentsSecurityPassword" & Date.Today.ToString("yyyyMMdd")) Then

            If String.IsNullOrEmpty(sValue2) Then

                PrecedentsSecurityPassword = String.Empty

            Else

                PrecedentsSecurityPassword = Encryption.Decrypt(sValue2)

            End If

        Else

            'ignore

        End If

    End Sub

    ''' <summary>
    ''' Nothing means not loaded yet. A missing setting loads as an empty string, which is cached,
    ''' so configuration is not read again.
    ''' </summary>
    Friend Shared Property PrecedentsSecurityPassword() As String
        Get
            If msPrecedentsSecurityPassword Is Nothing Then
                Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("PrecedentsSecurityPassword")
                If String.IsNullOrEmpty(sValue) Then
                    msPrecedentsSecurityPassword = String.Empty
                Else
                    msPrecedentsSecurityPassword = Encryption.Decrypt(sValue)
                End If
            End If
            Return msPrecedentsSecurityPassword
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                KHCommonControls.SharedProc.SetConfigurationSetting("PrecedentsSecurityPassword", String.Empty)
                msPrecedentsSecurityPassword = String.Empty
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("PrecedentsSecurityPassword", Encryption.Encrypt(value))
                msPrecedentsSecurityPassword = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads PrecedentsSecurityUserName only to trigger the first load, which fills this field and
    ''' the domain field.
    ''' </summary>
    Friend Shared ReadOnly Property PrecedentsSecurityUser() As String
        Get
            If msPrecedentsSecurityUser Is Nothing Then
                Dim sUserName As String = PrecedentsSecurityUserName
            End If
            Return msPrecedentsSecurityUser
        End Get
    End Property

    Friend Shared ReadOnly Property PrecedentsSecurityDomain() As String
        Get
            If msPrecedentsSecurityDomain Is Nothing Then
                Dim sUserName As String = PrecedentsSecurityUserName
            End If
            Return msPrecedentsSecurityDomain
        End Get
    End Property

    ''' <summary>
    ''' Uses the same lookup and cleanup pattern as SCWPFolder, but with the precedents stored
    ''' procedure and the SCPRECEDENTFOLDER column. A failed or empty lookup leaves the field
    ''' Nothing so that it is retried.
    ''' </summary>
    Public Shared ReadOnly Property PrecedentsFolder() As String
        Get
            If msPrecedentsFolder Is Nothing Then
                Dim oData As GalvoNix.KHData = New GalvoNix.KHData()
                Dim ds As System.Data.DataSet = Nothing
                Try
                    ds = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetPrecedentsFolder]", False)
                    If ds IsNot Nothing Then
                        If ds.Tables.Count > 0 Then
                            If ds.Tables(0).Rows.Count > 0 Then
                                msPrecedentsFolder = CStr(ds.Tables(0).Rows(0).Item("SCPRECEDENTFOLDER"))
                            End If
                        End If
                    End If
                Catch
                End Try
                If ds IsNot Nothing Then
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                End If
                If oData IsNot Nothing Then
                    Try
                        oData.CloseConnection()
                    Catch
                    End Try
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                End If
            End If
            Return msPrecedentsFolder
        End Get
    End Property

#End Region

#Region "Friend Functions"


    ''' <summary>
    ''' ElseIf short-circuits, so the precedents setting is not read from configuration while
    ''' client-document security is on.
    ''' </summary>
    Friend Shared Function UseAnyFolderSecurity() As Boolean

        If UseClientDocumentFolderSecurity Then

            Return True

        ElseIf UsePrecedentsFolderSecurity Then

            Return True

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Returns True when sPath is sCheck itself or lies inside it, compared case-insensitively. A
    ''' Nothing or empty argument, or any exception, gives False.
    ''' </summary>
    Friend Shared Function CheckPath(ByVal sCheck As String, ByVal sPath As String) As Boolean

        Try

            If String.IsNullOrEmpty(sCheck) Then

                Return False

            ElseIf String.IsNullOrEmpty(sPath) Then

                Return False

            Else

                ' A trailing backslash is appended to both paths so that only whole folder names
                ' match. A string with no backslash at all also gets one, because -1 is less than
                ' Length - 1.
                If sCheck.LastIndexOf("\") < sCheck.Length - 1 Then

                    sCheck = sCheck & "\"

                End If

                If sPath.LastIndexOf("\") < sPath.Length - 1 Then

                    sPath = sPath & "\"

                End If

                ' For example, sCheck "C:\Docs" and sPath "c:\docs\a.doc" become "c:\docs\" and
                ' "c:\docs\a.doc\", which gives index 0 and True. For sPath "C:\DocsOld\x", the
                ' string "c:\docsold\x\" does not contain "c:\docs\", so the index is -1 and the
                ' result is False.
                If sPath.ToLower.IndexOf(sCheck.ToLower) = 0 Then

                    Return True

                End If

            End If

        Catch

        End Try

        Return False

    End Function

#End Region

#Region "Public Properties"



    Public Shared Property LocalPath As String = String.Empty

#End Region

#Region "FileNet Shared Code"

    ''' <summary>
    ''' Builds the impersonation from the target directory and starts it before the check. Any
    ''' exception from Directory.Exists is swallowed, so the caller sees False instead of an error.
    ''' </summary>
    Public Shared Function DirectoryExists(ByVal sDirectory As String) As Boolean

        Dim impersonator As New ImpersonationClass(sDirectory)

        impersonator.StartImpersonation()

        DirectoryExists = False

        Try

            DirectoryExists = Directory.Exists(sDirectory)

        Catch
        End Try

        ' The impersonation is disposed after the check, in its own Try, so a failure during
        ' disposal cannot change the returned value.
        If impersonator IsNot Nothing Then
            Try
                impersonator.Dispose()
            Catch
            End Try

            impersonator = Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the DirectoryInfo from Directory.CreateDirectory, which also creates any missing
    ''' parent folders. On failure the caller gets the exception, not a Nothing result.
    ''' </summary>
    Public Shared Function DirectoryCreate(ByVal sDirectory As String) As DirectoryInfo

        Dim deferredException As Exception = Nothing

        Dim impersonator As New ImpersonationClass(sDirectory)

        impersonator.StartImpersonation()

        DirectoryCreate = Nothing

        Try

            DirectoryCreate = Directory.CreateDirectory(sDirectory)

        Catch exception As Exception

            ' The exception is held rather than rethrown immediately, so the impersonation below
            ' is always disposed before it propagates.
            deferredException = exception

        End Try

        If impersonator IsNot Nothing Then
            Try
                impersonator.Dispose()
            Catch
            End Try

            impersonator = Nothing
        End If

        ' The deferred exception is rethrown only after cleanup. If creation succeeded, the
        ' function returns normally.
        If deferredException IsNot Nothing Then Throw deferredException

    End Function

    ''' <summary>
    ''' This overload is non-recursive: Directory.Delete throws an IOException when the directory is
    ''' not empty. That exception reaches the caller only after the impersonation has been disposed.
    ''' </summary>
    Public Overloads Shared Sub DirectoryDelete(ByVal sDirectory As String)

        Dim deferredException As Exception = Nothing

        Dim impersonator As New ImpersonationClass(sDirectory)

        impersonator.StartImpersonation()

        Try

            Directory.Delete(sDirectory)

        Catch exception As Exception

            deferredException = exception

        End Try

        If impersonator IsNot Nothing Then
            Try
                impersonator.Dispose()
            Catch
            End Try

            impersonator = Nothing
        End If

        If deferredException IsNot Nothing Then Throw deferredException

    End Sub

    ''' <summary>
    ''' DebuggerHidden keeps the debugger from stepping into or breaking inside this overload.
    ''' Otherwise it follows the same defer-and-rethrow pattern as the non-recursive overload.
    ''' </summary>
    <DebuggerHidden()>
    Public Overloads Shared Sub DirectoryDelete(ByVal sDirectory As String, ByVal recursive As Boolean)

        Dim deferredException As Exception = Nothing

        Dim impersonator As New ImpersonationClass(sDirectory)

        impersonator.StartImpersonation()

        Try

            Directory.Delete(sDirectory, recursive)

        Catch exception As Exception

            deferredException = exception

        End Try

        If impersonator IsNot Nothing Then
            Try
                impersonator.Dispose()
            Catch
            End Try

            impersonator = Nothing
        End If

        If deferredException IsNot Nothing Then Throw deferredException

    End Sub

    ''' <summary>
    ''' Deletes as the configured client-document user, passing that user, domain and password
    ''' explicitly. This happens only when impersonation built from the path reports that none is
    ''' needed. When MustImpersonate is True, the method only disposes that probe and returns
    ''' without deleting anything.
    ''' </summary>
    Private Shared Sub DirectoryDeleteForCDUser(ByVal sDirectory As String, ByVal recursive As Boolean)

        Dim deferredException As Exception = Nothing

        Dim impersonator As ImpersonationClass = Nothing

        impersonator = New ImpersonationClass(sDirectory)

        ' The first ImpersonationClass is used only to read MustImpersonate, and it is disposed on
        ' both branches.
        If impersonator.MustImpersonate Then

            Try

                impersonator.Dispose()

            Catch

            End Try

        Else

            Try

                impersonator.Dispose()

            Catch

            End Try

            ' A new impersonation built from an empty path is started with the client-document
            ' credentials. Reading ClientDocumentsSecurityUser and ClientDocumentsSecurityDomain
            ' here triggers the credential load if it has not happened yet.
            impersonator = New ImpersonationClass(String.Empty)

            impersonator.StartImpersonation(NetworkSecurity.ClientDocumentsSecurityUser, NetworkSecurity.ClientDocumentsSecurityDomain, NetworkSecurity.ClientDocumentsSecurityPassword)

            Try

                Directory.Delete(sDirectory, recursive)

            Catch exception As Exception

                deferredException = exception

            End Try

            If impersonator IsNot Nothing Then
                Try
                    impersonator.Dispose()
                Catch
                End Try

                impersonator = Nothing
            End If

            ' As in the other helpers, a failure from the delete is rethrown only after the
            ' impersonation has been disposed.
            If deferredException IsNot Nothing Then Throw deferredException

        End If

    End Sub

#End Region

End Class
