#Region "Imports"
Imports System.Data.SqlClient
Imports System.Data
Imports System.IO
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Mail
#End Region
Partial Public Class KHData : Implements IDisposable

#Region "Declarations"

    Private moIsolationLevel As IsolationLevel = IsolationLevel.ReadUncommitted 'Use uncommitted
    Private mnCommandTimeout As Integer = 0     ' Evlavel command timeout value
    Private msEvlavelUser As String = String.Empty      ' Evlavel SQL User Id
    Private msEvlavelPassword As String = String.Empty  ' Evlavel SQL User password
    Private msDBType As String = String.Empty

    Private msAzureServer As String = String.Empty
    Private msAzureDBName As String = String.Empty
    Private msAzureDBUserName As String = String.Empty
    Private msAzureDBUserPwd As String = String.Empty

    Private moExceptionList As New List(Of Exception)
#End Region

#Region "Properties"

#End Region

#Region "Object Lifecycle"

    Public Sub New(ByVal bCheckForConsole As Boolean)
        Dim nCount As Integer
        Dim nSize As Integer
        Dim bUseAzure As Boolean
        Dim el As Exception
        Dim sEncrypted As String
        Dim sBuffer As String
        Dim ex As Exception
        Dim oEx As Exception

        ClearKHError()
        msError = ""

        '<Step 1> this will get the evlavel console path
        If bCheckForConsole Then
            msEvlavelConsole = EvlavelConsole()
            If mnErrorCode <> 0 Then
                Return
            Else
                ' <Step 1.2> console not found? flag the error
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    msEvlavelConsole = ""
                    mnErrorCode = KHErrorCodes.NoConsole
                    msError = "Cannot locate Console"
                End If
            End If
        End If

        msExePath = EvlavelExePath()        'get the install directory from the registry
        If mnErrorCode <> 0 Then Return
        If String.IsNullOrEmpty(msExePath) Then msExePath = ""

        '<Step 3> If we cannot get the Evlavel Installed folder as and won't be able to read the  Region settings e.g. mcRegion, mcCountryName
        If msExePath = "" Then
            msEvlavelSAMIni = ""
        Else
            msEvlavelSAMIni = msExePath
            If Strings.Right(msEvlavelSAMIni, 1) <> "\" Then msEvlavelSAMIni = msEvlavelSAMIni & "\"
            msEvlavelSAMIni = msEvlavelSAMIni & "sam.ini"

            'If the sam.ini cannot be found, then leave the path blank
            If Not File.Exists(msEvlavelSAMIni) Then
                msEvlavelSAMIni = ""
            End If
        End If

        ' <Step 4> Now typically we will expect hte windows logon to be zero. In this case we will need  to get the evlavel userid and password. we will also get the tdf password.
        mbWindowsLogon = False
        If msEvlavelSAMIni = "" Then        ' ... if we cannot find the sam.ini file
            msEvlavelServer = ""            ' ... Set the Evlavel SQL Server Name
            msEvlavelDatabase = ""          ' ... Set the Evlavel SQl Database Name
            msEvlavelPort = ""              ' ... Set the Evlavel SQL Port number
            msDocumentNamingMethod = ""      ' ... Set the Document naming method
            msIsolationLevel = "READ UNCOMMITTED"
            mnCommandTimeout = 0
            mbWindowsLogon = False           ' ... use Evlavel Logon
        Else

            Try
                msDBType = Space(256)              ' Database Region
                nSize = 256 : nCount = GetPrivateProfileString("database", "DBType", "", msDBType, nSize, msEvlavelSAMIni)
                msDBType = Strings.Left(msDBType, nCount)
            Catch ex
                msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
                msDBType = ""
                Return
            End Try

            If String.IsNullOrEmpty(msDBType) Then msDBType = "SQL"

            If String.IsNullOrEmpty(msDBType) Then
                bUseAzure = False
            Else
                bUseAzure = ((Not (msDBType = "SQL")) Or (msDBType = "AzureSQL"))
            End If

            If bUseAzure Then

                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure Server")
                Try
                    sEncrypted = Space(256)              ' Database Region
                    nSize = 256 : nCount = GetPrivateProfileString("database", "AzureServer", "", sEncrypted, nSize, msEvlavelSAMIni)
                    sEncrypted = Strings.Left(sEncrypted, nCount)

                Catch ep As Exception
                    sEncrypted = String.Empty
                End Try

                If (Not String.IsNullOrEmpty(sEncrypted)) Then
                    msAzureServer = Encryption.Decrypt(sEncrypted)
                    msEvlavelServer = msAzureServer
                End If


                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure DB Name")
                Try
                    sEncrypted = Space(256)              ' Database Region
                    nSize = 256 : nCount = GetPrivateProfileString("database", "AzureDBName", "", sEncrypted, nSize, msEvlavelSAMIni)
                    sEncrypted = Strings.Left(sEncrypted, nCount)

                Catch ep As Exception
                    sEncrypted = String.Empty
                End Try

                If (Not String.IsNullOrEmpty(sEncrypted)) Then
                    msAzureDBName = Encryption.Decrypt(sEncrypted)
                    msEvlavelDatabase = msAzureDBName
                End If

                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure DB Username")
                Try
                    sEncrypted = Space(256)              ' Database Region
                    nSize = 256 : nCount = GetPrivateProfileString("database", "AzureDBUserName", "", sEncrypted, nSize, msEvlavelSAMIni)
                    sEncrypted = Strings.Left(sEncrypted, nCount)

                Catch ep As Exception
                    sEncrypted = String.Empty
                End Try

                If (Not String.IsNullOrEmpty(sEncrypted)) Then
                    msAzureDBUserName = Encryption.Decrypt(sEncrypted)
                End If

                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure User Password")
                Try
                    sEncrypted = Space(256)              ' Database Region
                    nSize = 256 : nCount = GetPrivateProfileString("database", "AzureDBUserPwd", "", sEncrypted, nSize, msEvlavelSAMIni)
                    sEncrypted = Strings.Left(sEncrypted, nCount)

                Catch ep As Exception
                    sEncrypted = String.Empty
                End Try

                If (Not String.IsNullOrEmpty(sEncrypted)) Then
                    msAzureDBUserPwd = Encryption.Decrypt(sEncrypted)
                End If

                ' Builds the Azure connection string from the values read above.
                If GetEvlavelConnectionString() Then ClearKHError()

            Else
                Dim sValue As String = "0"
                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Windows Logon Setting")
                Try
                    sValue = Space(256)              ' Database Region
                    nSize = 256 : nCount = GetPrivateProfileString("database", "WindowsLogon", "", sValue, nSize, msEvlavelSAMIni)
                    sValue = Strings.Left(sValue, nCount)

                Catch oEx
                    sValue = "0"
                End Try

                If sValue = "1" Then mbWindowsLogon = True

                ' <Step 5> if we need a evlavel user and password, try to read them from the sam.ini
                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Evlavel User")
                Try
                    sBuffer = Space(256)                 ' Evlavel User ID, encrypted
                    nSize = 256 : nCount = GetPrivateProfileString("database", "evlavel", "", sBuffer, nSize, msEvlavelSAMIni)
                    sBuffer = Strings.Left(sBuffer, nCount)
                Catch oEx
                    sBuffer = String.Empty
                End Try
                If String.IsNullOrEmpty(sBuffer) Then
                    msEvlavelUser = Encryption.Decrypt("") ' Evlavel User ID
                Else
                    msEvlavelUser = Encryption.Decrypt(sBuffer) ' Evlavel User ID
                End If

                ' <Step 6> Next lets try to get the tdf, and decrypt the same
                SetKHError(KHErrorCodes.NoConnectionInfo, "Check TDF")
                Try
                    '  ... Get Evlavel Password from tdf key in sam.ini file
                    sBuffer = Space(256)                 ' Evlavel password, encrypted
                    nSize = 256 : nCount = GetPrivateProfileString("database", "tdf", "", sBuffer, nSize, msEvlavelSAMIni)
                    sBuffer = Strings.Left(sBuffer, nCount)
                Catch oEx
                    sBuffer = String.Empty ' set the password to blank
                End Try                 ' ... and ignore the fact that we cannot retrieve it
                If String.IsNullOrEmpty(sBuffer) Then
                    msEvlavelPassword = Encryption.Decrypt("<ENCRYPTED_DEFAULT_PASSWORD>") ' default Evlavel password
                Else
                    msEvlavelPassword = Encryption.Decrypt(sBuffer) ' Evlavel password
                End If

                '<Step 7> Now we will try to get the evlavel database or instance
                SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Server")
                Try
                    msEvlavelServer = Space(256)     ' ... Get Evlavel SQL Server Name
                    nSize = 256 : nCount = GetPrivateProfileString("database", "server", "", msEvlavelServer, nSize, msEvlavelSAMIni)
                    msEvlavelServer = Strings.Left(msEvlavelServer, nCount)
                Catch ex
                    msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
                    msEvlavelServer = "" ' If we cannot retrieve this, then we will not proceed
                    Return
                End Try
                If msEvlavelServer = "" Then
                    msError = msError & "Read was not successful. No error returned."
                    Return
                End If

                '<Step 8> We would also like to get evlavel database name
                SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Database")
                Try
                    msEvlavelDatabase = Space(256)   ' ... Get Evlavel SQl Database Name
                    nSize = 256 : nCount = GetPrivateProfileString("database", "database", "", msEvlavelDatabase, nSize, msEvlavelSAMIni)
                    msEvlavelDatabase = Strings.Left(msEvlavelDatabase, nCount)
                Catch ex
                    msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
                    msEvlavelDatabase = "" ' If we cannot retrieve this, then we will not proceed
                    Return
                End Try
                If msEvlavelDatabase = "" Then
                    msError = msError & "Read was not successful. No error returned."
                    Return
                End If

                '<Step 9> There are other settings we would like to get, like port
                SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Port")
                Try
                    msEvlavelPort = Space(256)       ' ... Get Evlavel SQL Port number
                    nSize = 256 : nCount = GetPrivateProfileString("database", "port", "", msEvlavelPort, nSize, msEvlavelSAMIni)
                    msEvlavelPort = Strings.Left(msEvlavelPort, nCount)
                Catch el
                    msEvlavelPort = "" ' It is OK, if thiss key is not available
                End Try

                '<Step 10>
                SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Document Naming Method")
                Try
                    nSize = 256
                    msDocumentNamingMethod = Space(256)  ' get the document naming method
                    nCount = GetPrivateProfileString("case", "documentnamingmethod", "", msDocumentNamingMethod, nSize, msEvlavelSAMIni)
                    msDocumentNamingMethod = Strings.Left(msDocumentNamingMethod, nCount)
                Catch ex
                    msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
                    msDocumentNamingMethod = ""
                    Return
                End Try

                If String.IsNullOrEmpty(msEvlavelServer) Then msEvlavelServer = ""
                If String.IsNullOrEmpty(msEvlavelDatabase) Then msEvlavelDatabase = ""
                If String.IsNullOrEmpty(msEvlavelPort) Then msEvlavelPort = ""
                If String.IsNullOrEmpty(msDocumentNamingMethod) Then msDocumentNamingMethod = ""

                Dim bConnectionChecked = False
                ' Check to see if a connection string can be established on the current DB configuration
                ' If it cannot it will set an error with the information
                If GetEvlavelConnectionString() Then
                    bConnectionChecked = True
                    ClearKHError()
                End If

                SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Isolation Level")
                Try
                    msIsolationLevel = Space(256)     ' ... Get ISOLATION LEVEL from the ini file
                    nSize = 256 : nCount = GetPrivateProfileString("database", "ISOLATION_LEVEL", "READ UNCOMMITTED", msIsolationLevel, nSize, msEvlavelSAMIni)
                    msIsolationLevel = Strings.Left(msIsolationLevel, nCount)
                Catch ex
                    msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
                    msIsolationLevel = "READ UNCOMMITTED" ' default
                End Try

                '<Step 11> default the isolation level

                msIsolationLevel = msIsolationLevel.ToUpper
                Select Case msIsolationLevel
                    Case "READ COMMITTED"
                        moIsolationLevel = IsolationLevel.ReadCommitted
                    Case "READ UNCOMMITTED"
                        moIsolationLevel = IsolationLevel.ReadUncommitted
                    Case "REPEATABLE READ"
                        moIsolationLevel = IsolationLevel.RepeatableRead
                    Case "SERIALIZABLE"
                        moIsolationLevel = IsolationLevel.Serializable
                    Case "SNAPSHOT"
                        moIsolationLevel = IsolationLevel.Snapshot
                    Case Else
                        msIsolationLevel = "READ UNCOMMITTED"
                        moIsolationLevel = IsolationLevel.ReadUncommitted
                End Select

                SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Lock Timeout")
                Dim sTimeout As String = "0"    ' Evlavel Lock timeout value
                Try
                    sTimeout = Space(256)             ' ... Get Lock timeout value from the ini file
                    nSize = 256 : nCount = GetPrivateProfileString("database", "LockTimeOut", "0", sTimeout, nSize, msEvlavelSAMIni)
                    sTimeout = Strings.Left(sTimeout, nCount)
                Catch ex
                    msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
                    sTimeout = "0" ' default
                End Try

                Try
                    mnCommandTimeout = CInt(sTimeout)
                    If mnCommandTimeout <= 0 Then mnCommandTimeout = 0 ' defaults to value zero (0)
                Catch : End Try

                If bConnectionChecked Then
                    ClearKHError()
                Else
                    SetKHError(KHErrorCodes.UnableToBuildConnectionString, "Unable to build connection string")
                End If


            End If

        End If      ' End of substep this runs only if msEvlavelSAMIni <> ""

    End Sub

#End Region

#Region "Data Member Procedures"

    ' This will iterate through the connection string options to determine what provides the 
    ' the greatest support to connect and work with the database. 
    Private Function GetEvlavelConnectionString() As Boolean
        If Not String.IsNullOrEmpty(msConnectionString) Then
            Return True
        End If
        If (Not String.IsNullOrEmpty(msDBType)) AndAlso
            (((Not (msDBType = "SQL")) Or (msDBType = "AzureSQL"))) Then
            msConnectionString = String.Format("Provider=SQLNCLI11;Password={0};User ID={1};Initial Catalog={2};Data Source={3};Encrypt=yes;",
                                                msAzureDBUserPwd, msAzureDBUserName, msAzureDBName, msAzureServer)


            Return True
        End If

        Dim oProviderKey As RegistryKey = Nothing
        Try
            oProviderKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI12",
                                                 RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' swallow this Exception, this means this installation is not
            ' present on the system.
            oProviderKey = Nothing
        End Try
        If oProviderKey IsNot Nothing Then
            oProviderKey.Close()
            ClearKHError()
            msConnectionString = "Provider=SQLNCLI12;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msEvlavelDatabase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If
            msProvider = "SQLNCLI12"
            Return True
        End If

        Try
            oProviderKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI11",
                                                 RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' swallow this Exception, this means this installation is not
            ' present on the system.
            oProviderKey = Nothing
        End Try
        If oProviderKey IsNot Nothing Then
            oProviderKey.Close()
            ClearKHError()
            msConnectionString = "Provider=SQLNCLI11;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msEvlavelDatabase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If
            msProvider = "SQLNCLI11"
            Return True
        End If

        Try
            oProviderKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI10",
                                                 RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' swallow this Exception, this means this installation is not
            ' present on the system.
            oProviderKey = Nothing
        End Try
        If oProviderKey IsNot Nothing Then
            oProviderKey.Close()
            ClearKHError()
            msConnectionString = "Provider=SQLNCLI10;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msEvlavelDatabase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If
            msProvider = "SQLNCLI10"
            Return True
        End If

        ' SQLNCLI10 not registered, continue on with next attempt SQLNCLI9.

        Try
            oProviderKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI9",
                                                 RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' swallow this Exception, this means this installation is not
            ' present on the system.
            oProviderKey = Nothing
        End Try
        If oProviderKey IsNot Nothing Then
            oProviderKey.Close()
            ClearKHError()
            msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msEvlavelDatabase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If
            msProvider = "SQLNCLI"
            Return True
        End If

        ' Still could not find driver. connection string of provider name SQLNCLI

        Try
            oProviderKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI",
                                                 RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' swallow this Exception, this means this installation is not
            ' present on the system.
            oProviderKey = Nothing
        End Try
        If oProviderKey IsNot Nothing Then
            oProviderKey.Close()
            ClearKHError()
            msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msEvlavelDatabase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If
            msProvider = "SQLNCLI"
            Return True

        End If

        Try
            oProviderKey = Registry.ClassesRoot.OpenSubKey("SQLOLEDB",
                                                 RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' swallow this Exception, this means this installation is not
            ' present on the system.
            oProviderKey = Nothing
        End Try
        If oProviderKey IsNot Nothing Then
            oProviderKey.Close()
            ClearKHError()
            msConnectionString = "Provider=SQLOLEDB;Data Source=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Initial Catalog=" & msEvlavelDatabase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "User Id=" & msEvlavelUser & ";Password=" & msEvlavelPassword & ";"
            End If
            msProvider = "SQLOLEDB"
            Return True

        End If

        ' if we have made it this far, there is no driver found, set your error and return
        SetKHError(KHErrorCodes.UnableToBuildConnectionString, "Unable to build connection string")
        Return False

    End Function
#End Region

End Class
