' Decides whether the current Windows user may act as a stored handler. Each LogonToKeyhouse
' overload reads a key value CK from the database and finds a handler code and a stored
' confirmation in a layered per-user registry tree. It then loads that handler's logon row and
' checks two HMAC values built by HashString: one marks the handler inactive, and the other binds
' the stored password to this domain, machine and Windows account. The handler code and its
' privilege bits are left in the shared properties sHandler and nPrivileges. Each Return after the
' connection is opened first closes it through DBCode.
Imports GalvoNix
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.Security.Principal

Public Class LogonHandler

    ''' <summary>
    ''' Returns True only when a handler code is found, the handler is not marked inactive, and the
    ''' registry confirmation equals the expected HMAC of the handler's password.
    ''' </summary>
    Public Shared Function LogonToKeyhouse(ByVal sApplicationName As String) As Boolean
        Dim oRegKey As Microsoft.Win32.RegistryKey = GetAppRegistryKey(sApplicationName)
        Dim oServerKey As Microsoft.Win32.RegistryKey
        Dim oDatabaseKey As Microsoft.Win32.RegistryKey
        Dim sDesktopConfirmation As String = ""
        Dim sDBDesktopConfirmation As String = ""
        Dim sCurrentlyRunningSupervisor As String = ""
        Dim bCurrentlyRunning As Boolean
        Dim ds As DataSet = Nothing
        Dim drSQL As DataRow = Nothing
        Dim sCK As String = ""

        ' The result is ignored, because FillDataSetStayConnected opens again and reuses the same
        ' shared instance.
        DBCode.OpenDBConnection(sApplicationName)
        Try
            ' A missing DataSet, table or row throws into the empty Catch, which leaves sCK empty;
            ' the hashes below are then keyed by their prefix text alone.
            ds = DBCode.FillDataSetStayConnected("[dbo].[ky_NETGetCK]", sApplicationName)
            drSQL = ds.Tables(0).Rows(0)
        Catch ex As Exception
        End Try
        Try
            If drSQL IsNot Nothing Then
                sCK = drSQL("CK")
                drSQL = Nothing
            End If
        Catch ex As Exception

        End Try
        Try
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Catch ex As Exception

        End Try


        bCurrentlyRunning = False
        ' The CURRENTLYRUNNING layer is read only when a framework process runs in this process's
        ' Windows session, so the same process in another user's session on the machine does not
        ' count.
        Dim currentProcess As Process = Process.GetCurrentProcess()
        Dim aProcs = System.Diagnostics.Process.GetProcessesByName("KHFramework")
        Dim p As Process
        For Each p In aProcs
            If p.SessionId = currentProcess.SessionId Then
                bCurrentlyRunning = True
                Exit For
            End If
        Next p
        ' The .vshost name is searched only when no process at all has the plain name, so
        ' plain-name processes that run only in other sessions still skip this search.
        If aProcs.Count = 0 Then
            aProcs = System.Diagnostics.Process.GetProcessesByName("KHFramework.vshost")
            For Each p In aProcs
                If p.SessionId = currentProcess.SessionId Then
                    bCurrentlyRunning = True
                    Exit For
                End If
            Next p
        End If
        Dim oCurrentlyRunningKey As Microsoft.Win32.RegistryKey = Nothing
        If bCurrentlyRunning = True Then

            Try
                oCurrentlyRunningKey = oRegKey.OpenSubKey("CURRENTLYRUNNING", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        oServerKey = Nothing
        Try
            ' The server and database subkeys are named by values from the shared KHData instance,
            ' so each server and database pair keeps its own settings. Missing keys are created so
            ' that the copy-down writes below have a target.
            oServerKey = oRegKey.OpenSubKey(DBCode.moKHD.EvlavelServer, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oServerKey Is Nothing Then
            Try
                oServerKey = oRegKey.CreateSubKey(DBCode.moKHD.EvlavelServer, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try

        End If

        oDatabaseKey = Nothing
        Try
            oDatabaseKey = oServerKey.OpenSubKey(DBCode.moKHD.EvlavelDatabase, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oDatabaseKey Is Nothing Then
            Try
                oDatabaseKey = oServerKey.CreateSubKey(DBCode.moKHD.EvlavelDatabase, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        ' The lookup order is CURRENTLYRUNNING, database key, server key, application key, and the
        ' first non-empty value wins. A value found at server or application level is copied down
        ' to the database key, so later lookups find it there.
        ' A handler left from an earlier call is not reused.
        sHandler = ""
        If Not oCurrentlyRunningKey Is Nothing Then
            sHandler = oCurrentlyRunningKey.GetValue("KHDesktopHandler", "")
        End If
        If sHandler = "" Then
            sHandler = oDatabaseKey.GetValue("KHDesktopHandler", "")
            If sHandler = "" Then
                sHandler = oServerKey.GetValue("KHDesktopHandler", "")
                If sHandler = "" Then
                    sHandler = oRegKey.GetValue("KHDesktopHandler", "")
                    If sHandler <> "" Then
                        oDatabaseKey.SetValue("KHDesktopHandler", sHandler)
                    End If
                Else
                    oDatabaseKey.SetValue("KHDesktopHandler", sHandler)
                End If
            End If
        End If
        If sHandler = "" Then
            DBCode.CloseDBConnection()
            Return False
        End If

        Dim sPassword As String = ""
        Dim sActive As String = ""
        Dim sSupervisor As String = ""
        Try
            ds = Nothing
            ' The handler code is the only parameter. If ds is Nothing, the Tables access throws
            ' into the empty Catch, and the checks continue with empty password and active values.
            ds = DBCode.FillDataSetStayConnected("[dbo].[ky_NETGetHandlerLogon]", sApplicationName, sHandler)

            ' A result with no tables fails at once, whereas a table with no rows falls through to
            ' the checks.
            If ds.Tables.Count = 0 Then
                ds.Dispose()
                ds = Nothing
                DBCode.CloseDBConnection()
                Return False
            End If

            If ds.Tables(0).Rows.Count = 0 Then
                sPassword = ""
                sActive = ""
                sSupervisor = ""
                nPrivileges = 0
                ' With no row, Active is empty and can never equal the 88-character Base64 hash,
                ' so the decision rests on the confirmation matching the hash of an empty
                ' password.
                GoTo CheckPasswordDesktop
            End If

            sPassword = ds.Tables(0).Rows(0)("Password")
            sActive = ds.Tables(0).Rows(0)("Active")
            sSupervisor = ds.Tables(0).Rows(0)("Supervisor")
            ' nPrivileges is written before the checks, so it keeps this handler's bits even when
            ' the logon is refused afterwards.
            nPrivileges = ds.Tables(0).Rows(0)("BitWiseID")

        Catch ex As Exception
        End Try

CheckPasswordDesktop:
        ' Active is stored as an HMAC of "No" keyed by the handler code plus CK, so the inactive
        ' marker differs for each handler. Any other value, including an empty one, counts as
        ' active.
        If sActive = HashString("No", sHandler, sCK) Then
            DBCode.CloseDBConnection()
            Return False
        End If
        sDBDesktopConfirmation = ""

        ' The confirmation goes through the same four layers and the same copy-down as the handler
        ' code.
        If Not oCurrentlyRunningKey Is Nothing Then
            sDBDesktopConfirmation = oCurrentlyRunningKey.GetValue("KHDesktopConfirmation", "")
        End If

        If sDBDesktopConfirmation = "" Then
            sDBDesktopConfirmation = oDatabaseKey.GetValue("KHDesktopConfirmation", "")
            If sDBDesktopConfirmation = "" Then
                sDBDesktopConfirmation = oServerKey.GetValue("KHDesktopConfirmation", "")
                If sDBDesktopConfirmation = "" Then
                    sDBDesktopConfirmation = oRegKey.GetValue("KHDesktopConfirmation", "")
                    If sDBDesktopConfirmation <> "" Then
                        oDatabaseKey.SetValue("KHDesktopConfirmation", sDBDesktopConfirmation)
                    End If
                Else
                    oDatabaseKey.SetValue("KHDesktopConfirmation", sDBDesktopConfirmation)
                End If
            End If


        End If
        If sDBDesktopConfirmation <> HashString(sPassword, CKName() & WindowsIdentity.GetCurrent.Name, sCK) Then
            DBCode.CloseDBConnection()
            Return False
        End If





        ' The handler code is written only after both checks pass; CloseDBConnection then disposes
        ' this instance and clears DBCode.moKHD.
        DBCode.moKHD.CurrentHandlerCode = sHandler

        DBCode.CloseDBConnection()
        Return True
    End Function

    ''' <summary>
    ''' Follows the same steps as the one-argument overload, except that the connection is opened
    ''' under sSetApplicationName while the registry tree and both stored-procedure calls use
    ''' sApplicationName.
    ''' </summary>
    Public Shared Function LogonToKeyhouse(ByVal sApplicationName As String, ByVal sSetApplicationName As String) As Boolean
        Dim oRegKey As Microsoft.Win32.RegistryKey = GetAppRegistryKey(sApplicationName)
        Dim oServerKey As Microsoft.Win32.RegistryKey
        Dim oDatabaseKey As Microsoft.Win32.RegistryKey
        Dim sDesktopConfirmation As String = ""
        Dim sDBDesktopConfirmation As String = ""
        Dim sCurrentlyRunningSupervisor As String = ""
        Dim bCurrentlyRunning As Boolean
        Dim ds As DataSet = Nothing
        Dim drSQL As DataRow = Nothing
        Dim sCK As String = ""

        ' OpenDBConnection names the shared instance only when it creates it, so this call fixes
        ' the name to sSetApplicationName, and the later fills that pass sApplicationName reuse
        ' that instance. If an unclosed instance already exists, neither name is applied.
        DBCode.OpenDBConnection(sSetApplicationName)
        Try
            ds = DBCode.FillDataSetStayConnected("[dbo].[ky_NETGetCK]", sApplicationName)
            drSQL = ds.Tables(0).Rows(0)
        Catch ex As Exception
        End Try
        Try
            If drSQL IsNot Nothing Then
                sCK = drSQL("CK")
                drSQL = Nothing
            End If
        Catch ex As Exception

        End Try
        Try
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Catch ex As Exception

        End Try


        bCurrentlyRunning = False
        Dim currentProcess As Process = Process.GetCurrentProcess()
        Dim aProcs = System.Diagnostics.Process.GetProcessesByName("KHFramework")
        Dim p As Process
        For Each p In aProcs
            If p.SessionId = currentProcess.SessionId Then
                bCurrentlyRunning = True
                Exit For
            End If
        Next p
        If aProcs.Count = 0 Then
            aProcs = System.Diagnostics.Process.GetProcessesByName("KHFramework.vshost")
            For Each p In aProcs
                If p.SessionId = currentProcess.SessionId Then
                    bCurrentlyRunning = True
                    Exit For
                End If
            Next p
        End If
        Dim oCurrentlyRunningKey As Microsoft.Win32.RegistryKey = Nothing
        If bCurrentlyRunning = True Then

            Try
                oCurrentlyRunningKey = oRegKey.OpenSubKey("CURRENTLYRUNNING", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        oServerKey = Nothing
        Try
            oServerKey = oRegKey.OpenSubKey(DBCode.moKHD.EvlavelServer, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oServerKey Is Nothing Then
            Try
                oServerKey = oRegKey.CreateSubKey(DBCode.moKHD.EvlavelServer, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try

        End If

        oDatabaseKey = Nothing
        Try
            oDatabaseKey = oServerKey.OpenSubKey(DBCode.moKHD.EvlavelDatabase, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oDatabaseKey Is Nothing Then
            Try
                oDatabaseKey = oServerKey.CreateSubKey(DBCode.moKHD.EvlavelDatabase, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            End Try
        End If

        sHandler = ""
        If Not oCurrentlyRunningKey Is Nothing Then
            sHandler = oCurrentlyRunningKey.GetValue("KHDesktopHandler", "")
        End If
        If sHandler = "" Then
            sHandler = oDatabaseKey.GetValue("KHDesktopHandler", "")
            If sHandler = "" Then
                sHandler = oServerKey.GetValue("KHDesktopHandler", "")
                If sHandler = "" Then
                    sHandler = oRegKey.GetValue("KHDesktopHandler", "")
                    If sHandler <> "" Then
                        oDatabaseKey.SetValue("KHDesktopHandler", sHandler)
                    End If
                Else
                    oDatabaseKey.SetValue("KHDesktopHandler", sHandler)
                End If
            End If
        End If
        If sHandler = "" Then
            DBCode.CloseDBConnection()
            Return False
        End If

        Dim sPassword As String = ""
        Dim sActive As String = ""
        Dim sSupervisor As String = ""
        Try
            ds = Nothing
            ds = DBCode.FillDataSetStayConnected("[dbo].[ky_NETGetHandlerLogon]", sApplicationName, sHandler)

            If ds.Tables.Count = 0 Then
                ds.Dispose()
                ds = Nothing
                DBCode.CloseDBConnection()
                Return False
            End If

            If ds.Tables(0).Rows.Count = 0 Then
                sPassword = ""
                sActive = ""
                sSupervisor = ""
                nPrivileges = 0
                GoTo CheckPasswordDesktop
            End If

            sPassword = ds.Tables(0).Rows(0)("Password")
            sActive = ds.Tables(0).Rows(0)("Active")
            sSupervisor = ds.Tables(0).Rows(0)("Supervisor")
            nPrivileges = ds.Tables(0).Rows(0)("BitWiseID")

        Catch ex As Exception
        End Try

CheckPasswordDesktop:
        ' Same per-handler inactive marker as in the other overload, keyed by the handler code
        ' plus CK.
        If sActive = HashString("No", sHandler, sCK) Then
            DBCode.CloseDBConnection()
            Return False
        End If
        sDBDesktopConfirmation = ""

        If Not oCurrentlyRunningKey Is Nothing Then
            sDBDesktopConfirmation = oCurrentlyRunningKey.GetValue("KHDesktopConfirmation", "")
        End If

        If sDBDesktopConfirmation = "" Then
            sDBDesktopConfirmation = oDatabaseKey.GetValue("KHDesktopConfirmation", "")
            If sDBDesktopConfirmation = "" Then
                sDBDesktopConfirmation = oServerKey.GetValue("KHDesktopConfirmation", "")
                If sDBDesktopConfirmation = "" Then
                    sDBDesktopConfirmation = oRegKey.GetValue("KHDesktopConfirmation", "")
                    If sDBDesktopConfirmation <> "" Then
                        oDatabaseKey.SetValue("KHDesktopConfirmation", sDBDesktopConfirmation)
                    End If
                Else
                    oDatabaseKey.SetValue("KHDesktopConfirmation", sDBDesktopConfirmation)
                End If
            End If


        End If
        ' The confirmation key again combines domain, machine and Windows account, so it does not
        ' depend on either application name.
        If sDBDesktopConfirmation <> HashString(sPassword, CKName() & WindowsIdentity.GetCurrent.Name, sCK) Then
            DBCode.CloseDBConnection()
            Return False
        End If





        DBCode.moKHD.CurrentHandlerCode = sHandler

        DBCode.CloseDBConnection()
        Return True
    End Function
    ''' <summary>
    ''' Set only from a handler row, or to 0 when that row is missing; a call that fails earlier
    ''' leaves the previous value in place.
    ''' </summary>
    Public Shared Property nPrivileges() As Int64 = 0

    ''' <summary>
    ''' Reset and then filled by every logon attempt that reaches the registry lookup, whether or
    ''' not the logon succeeds afterwards.
    ''' </summary>
    Public Shared Property sHandler As String = ""

    ''' <summary>
    ''' Walks HKEY_CURRENT_USER\Software, then a fixed subkey, then one named after the application,
    ''' opening each level for read/write and creating it when the open gives Nothing or throws.
    ''' Returns Nothing if any level cannot be created.
    ''' </summary>
    Private Shared Function GetAppRegistryKey(ByVal sApplicationName As String) As Microsoft.Win32.RegistryKey
        Dim oSWkey As Microsoft.Win32.RegistryKey = Nothing
        Try
            oSWkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)

        Catch ex As Exception
        End Try
        If oSWkey Is Nothing Then
            Try
                oSWkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try

        End If
        If oSWkey Is Nothing Then Return Nothing

        Dim oKeyhouseRegKey As Microsoft.Win32.RegistryKey
        oKeyhouseRegKey = Nothing
        Try
            oKeyhouseRegKey = oSWkey.OpenSubKey("Keyhouse", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oKeyhouseRegKey Is Nothing Then
            Try
                oKeyhouseRegKey = oSWkey.CreateSubKey("Keyhouse", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try

        End If
        If oKeyhouseRegKey Is Nothing Then Return Nothing

        Dim oApplicationRegKey As Microsoft.Win32.RegistryKey
        oApplicationRegKey = Nothing
        Try
            oApplicationRegKey = oKeyhouseRegKey.OpenSubKey(sApplicationName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oApplicationRegKey Is Nothing Then
            Try
                oApplicationRegKey = oKeyhouseRegKey.CreateSubKey(sApplicationName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try

        End If
        If oApplicationRegKey Is Nothing Then Return Nothing
        Return oApplicationRegKey
    End Function
    ''' <summary>
    ''' Computes HMAC-SHA512 keyed by the UTF-32 bytes of sPrefix &amp; CK over the UTF-32 bytes of
    ''' StringToHash, and returns the 64-byte result as an 88-character Base64 string. UTF-32 uses
    ''' four bytes per character, so a key text longer than 32 characters exceeds the 128-byte
    ''' SHA-512 block and is hashed first. Changing the encoding or the order of concatenation would
    ''' break every stored value.
    ''' </summary>
    Private Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String, ByVal CK As String) As String
        Dim utf32 As System.Text.UTF32Encoding
        utf32 = New System.Text.UTF32Encoding
        Dim byteSource As Byte() = utf32.GetBytes(sPrefix & CK)
        Dim byteHash() As Byte = utf32.GetBytes(StringToHash)
        Dim hash512 As HMACSHA512 = New HMACSHA512(byteSource)

        byteSource = hash512.ComputeHash(byteHash)

        Return Convert.ToBase64String(byteSource)
    End Function
    ''' <summary>
    ''' Produces text such as CORP-PC01, which ties stored confirmations to this domain and machine.
    ''' </summary>
    Private Shared Function CKName() As String
        Return System.Environment.UserDomainName & "-" & System.Environment.MachineName
    End Function
End Class
