' Copies network-secured documents into per-checkout local folders and later reconciles those
' copies, using a helper class that runs file-system work under another Windows account.
' FileGetLocal makes sure LocalPath exists, creates a uniquely named Local<ticks> subfolder,
' copies the file there with its timestamps, restricts the folder, and grants the current user
' FullControl on the copy while impersonating the client documents account. ReviewCheckouts works
' the other way: it reads this handler's checkouts from the database, releases and deletes copies
' no longer open on this machine, passing edited ones to FileSaveNewVersion, then sweeps leftover
' Local* folders. Every ImpersonationClass that starts impersonating is disposed afterwards so the
' impersonation is reverted.
Imports GalvoNix
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Security
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.SymmetricAlgorithm
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal


Partial Public Class NetworkSecurity

    ''' <summary>
    ''' Event signatures for the shared methods; the ByRef nResponse lets a handler hand a choice
    ''' back to the code that raised the event.
    ''' </summary>
    Public Delegate Sub DocumentAlreadyCheckedOutEventHandler(ByVal oOwner As Object, ByVal sPath As String, ByVal sHandler As String, ByVal dCheckedOutAt As Date, ByRef nResponse As Integer)
    Public Delegate Sub CannotCheckoutDocumentCreateFolderEventHandler(ByVal oOwner As Object, ByVal sLocalPath As String, ByVal sException As String, ByRef nResponse As Integer)
    Public Delegate Sub CannotCheckoutDocumentLocalCopyFailEventHandler(ByVal oOwner As Object, ByVal sLocalPath As String, ByVal sException As String, ByRef nResponse As Integer)
    Public Delegate Sub NavigateToOpenDocumentEventHandler(ByVal sFile As String, ByVal oOwnerWindow As Object)
    Public Delegate Sub GetStopwatchMillisecondsEventHandler(ByRef nMilliSeconds As Integer)
    Public Delegate Sub LogDebugErrorEventHandler(ByVal ex As Exception, ByVal sProcedure As String, ByVal sCurrentAction As String)
    Public Delegate Sub LogHandledErrorEventHandler(ByVal ex As Exception)
    Public Delegate Sub StartStopwatchEventHandler()

    ''' <summary>
    ''' Returns Nothing when sFile does not exist and sFile itself when FileUsesNetworkSecurity
    ''' reports False. Every failure after that raises an event and returns an empty string,
    ''' whatever a handler writes back as the response. Otherwise it returns the full path of the
    ''' new local copy.
    ''' </summary>
    Public Shared Function FileGetLocal(ByVal sFile As String, ByVal oOwnerWindow As Object, ByVal sCurrentHandler As String) As String
        Dim sCurrentUser As String = Nothing
        Try
            ' The name is read before any impersonation, so the FullControl rule further down goes
            ' to the caller's own account; if it cannot be read, an empty name is used.
            sCurrentUser = WindowsIdentity.GetCurrent.Name()
        Catch ex As Exception
            sCurrentUser = String.Empty
        End Try
        Try
            If FileExists(sFile) = False Then
                Return Nothing
            ElseIf FileUsesNetworkSecurity(sFile) = False Then
                Return sFile
            End If
        Catch ex As Exception
            ' A failure while checking the source is only logged, not raised as a checkout event.
            RaiseEvent LogHandledError(ex)
            Return String.Empty
        End Try

        Dim sLocalPath As String = LocalPath
        Try
            ' The folder is checked again after the Try, because a create that reports no error
            ' but leaves no folder must also end the checkout.
            If DirectoryExists(sLocalPath) = False Then
                DirectoryCreate(sLocalPath)
            End If
        Catch ex As Exception
            RaiseEvent LogDebugError(ex, "Globals.CheckoutDocument", "Create Checkout Folder")
            Dim nCheckoutResponse As Integer
            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, ex.Message, nCheckoutResponse)
            Return String.Empty
        End Try
        If DirectoryExists(sLocalPath) = False Then
            Dim nCheckoutResponse As Integer
            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, "Folder was not created. No errors were reported", nCheckoutResponse)
            Return String.Empty
        End If

        Call DirectorySetAccessToCDUser(sLocalPath)
        Dim cImp As ImpersonationClass = Nothing
        ' Each call gets its own subfolder named from the current tick count, e.g.
        ' LocalPath\Local12345, so checkouts of same-named files land in separate folders;
        ' ReviewCheckouts later finds these through the Local* pattern.
        sLocalPath = System.IO.Path.Combine(sLocalPath, String.Concat("Local", Date.Now.Ticks.ToString))

        Try
            If DirectoryExists(sLocalPath) = False Then
                DirectoryCreate(sLocalPath)
            End If
        Catch ex As Exception
            RaiseEvent LogDebugError(ex, "Globals.CheckoutDocument", "Create Checkout Folder")
            Dim nCheckoutResponse As Integer
            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, ex.Message, nCheckoutResponse)
            Return String.Empty
        End Try
        If DirectoryExists(sLocalPath) = False Then
            Dim nCheckoutResponse As Integer
            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, "Folder was not created. No errors were reported", nCheckoutResponse)
            Return String.Empty
        End If

        Call DirectorySetAccessToCDUser(sLocalPath)

        ' The copy keeps the source file name, e.g. X:\docs\a.docx becomes
        ' LocalPath\Local12345\a.docx.
        sLocalPath = System.IO.Path.Combine(sLocalPath, System.IO.Path.GetFileName(sFile))
        Try
            Call FileCopy(sFile, False, sLocalPath, False, False)
            ' Each timestamp is read and written in its own Try, so one unreadable or unwritable
            ' time does not stop the others; a time that could not be read stays at the Date
            ' default.
            Dim dtCreated As Date
            Dim dtAccessed As Date
            Dim dtModified As Date
            Try
                dtCreated = FileGetCreationTime(sFile)
            Catch
            End Try
            Try
                dtAccessed = FileGetLastAccessTime(sFile)
            Catch
            End Try
            Try
                dtModified = FileGetLastWriteTime(sFile)
            Catch
            End Try
            Try
                Call FileSetCreationTime(sLocalPath, dtCreated)
            Catch
            End Try
            Try
                Call FileSetLastAccessTime(sLocalPath, dtAccessed)
            Catch
            End Try
            Try
                Call FileSetLastWriteTime(sLocalPath, dtModified)
            Catch
            End Try
            ' Once the copy and its times are in place, the checkout folder is restricted, and the
            ' file itself then gets an explicit rule for the current user.
            Call DirectoryRestrictAccessToCDUser(System.IO.Path.GetDirectoryName(sLocalPath))

            cImp = New ImpersonationClass(String.Empty)
            Try
                ' A failed logon is swallowed inside StartImpersonation, and the ACL change below
                ' then runs as the current identity.
                Call cImp.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
            Catch
            End Try
            Dim oFileInfo As System.IO.FileInfo = Nothing
            Dim oFileAccessControl As System.Security.AccessControl.FileSecurity = Nothing
            oFileInfo = New System.IO.FileInfo(sLocalPath)
            Try
                oFileAccessControl = oFileInfo.GetAccessControl()
            Catch
            End Try
            ' If the existing ACL cannot be read, a new empty FileSecurity is built so the rule
            ' can still be added before SetAccessControl.
            If oFileAccessControl Is Nothing Then
                oFileAccessControl = New System.Security.AccessControl.FileSecurity()
            End If
            oFileAccessControl.AddAccessRule(New FileSystemAccessRule(sCurrentUser, FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow))
            oFileInfo.SetAccessControl(oFileAccessControl)
            Try
                cImp.Dispose()
            Catch
            End Try
        Catch ex As Exception
            ' An error after the impersonation started must still end it.
            If cImp IsNot Nothing Then
                ' Dispose is guarded by disposedValue, so calling it again after the earlier
                ' Dispose in the Try does nothing.
                Try
                    cImp.Dispose()
                Catch
                End Try
            End If
            RaiseEvent LogDebugError(ex, "Globals.CheckoutDocument", "Copy Local")
            Dim nCheckoutResponse As Integer
            RaiseEvent CannotCheckoutDocumentLocalCopyFail(oOwnerWindow, sLocalPath, ex.Message, nCheckoutResponse)
            Return String.Empty
        End Try
        ' A copy that reported no error but left no file is still treated as a failed checkout.
        If FileExists(sLocalPath) = False Then
            Dim nCheckoutResponse As Integer
            RaiseEvent CannotCheckoutDocumentLocalCopyFail(oOwnerWindow, sLocalPath, "No local copy created, no error reported.", nCheckoutResponse)
            Return String.Empty
        End If

        Return sLocalPath
    End Function


    ''' <summary>
    ''' Releases one checkout row through ky_NETSPUndoCheckout, sending the handler code as
    ''' VarChar(10); the local file is not touched. An exception from ExecuteNonQuery reaches the
    ''' caller and skips the connection cleanup below.
    ''' </summary>
    Public Shared Sub UndoCheckoutByTrackReference(ByVal nTrackReference As Integer, ByVal sCurrentHandler As String)
        Dim oTrackReferenceParam As New OleDbParameter("TrackReference", OleDbType.Integer)
        oTrackReferenceParam.Value = nTrackReference
        Dim oHandlerParam As New OleDbParameter("Handler", OleDbType.VarChar, 10)
        oHandlerParam.Value = sCurrentHandler
        Dim params() As OleDbParameter = {oTrackReferenceParam, oHandlerParam}

        Dim oData As New KHData()
        oData.ExecuteNonQuery("[dbo].[ky_NETSPUndoCheckout]", params, True)
        Try
            oData.CloseConnection()
        Catch
        End Try
        Try
            oData.Dispose()
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing unless LocalPath is set and some folder security is in use. It works in two
    ''' passes: first the database-recorded checkouts of this handler on this machine, then a
    ''' file-system sweep of every Local* folder under LocalPath.
    ''' </summary>
    Public Shared Sub ReviewCheckouts(ByVal sCurrentHandler As String)
        If String.IsNullOrEmpty(LocalPath) Then
            Exit Sub
        ElseIf UseAnyFolderSecurity() = False Then
            Exit Sub
        End If

        Dim oHandlerParam As New OleDbParameter("Handler", OleDbType.VarChar, 10)
        oHandlerParam.Value = sCurrentHandler
        Dim params() As OleDbParameter = {oHandlerParam}
        Dim oData As KHData = Nothing
        Dim rsCheckouts As DataSet = Nothing
        ' Any failure creating KHData or filling the data set leaves rsCheckouts Nothing, which
        ' skips the first pass entirely.
        Try
            If oData Is Nothing Then
                Try
                    oData = New KHData()
                Catch
                End Try
            End If
            rsCheckouts = oData.FillDataSet("[dbo].[ky_NETSPGetCheckedOutFiles]", params, True)
        Catch
        End Try
        If rsCheckouts IsNot Nothing Then
            If rsCheckouts.Tables IsNot Nothing AndAlso rsCheckouts.Tables.Count > 0 AndAlso rsCheckouts.Tables(0).Rows IsNot Nothing AndAlso rsCheckouts.Tables(0).Rows.Count > 0 Then
                Dim sLocalMachine As String = Environment.MachineName
                For Each r As DataRow In rsCheckouts.Tables(0).Rows
                    ' A row is acted on only when it belongs to this handler and this machine and
                    ' its local copy still exists and is not open; copies still in use stay
                    ' checked out until a later review.
                    If r.Item("Handler") = sCurrentHandler AndAlso r.Item("LocalHost") = sLocalMachine AndAlso FileExists(r.Item("LocalPath")) AndAlso FileIsInUse(r.Item("LocalPath")) = False Then
                        'Free the checkout
                        Call UndoCheckoutByTrackReference(r.Item("TrackReference"), sCurrentHandler)
                        ' The checkout is released first, then the copy's last write time is
                        ' compared with the recorded one. Recorded 10:00:00 against a local
                        ' 10:00:05 gives 5 seconds, so a new version is saved; 10:00:02 gives 2
                        ' and counts as unchanged.
                        If DateDiff(DateInterval.Second, r.Item("LastWriteTime"), FileGetLastWriteTime(r.Item("LocalPath"))) > 2 Then
                            'Then if the file has been modified in any way, save it back to the database but don't save too often
                            Try
                                ' If saving fails, Continue For skips the deletes below, so the
                                ' edited copy stays on disk even though its checkout row is
                                ' already released.
                                Call FileSaveNewVersion(r.Item("TrackReference"), r.Item("FilePath"), r.Item("LocalPath"), sCurrentHandler, "Modified")
                            Catch
                                ' The edits could not be saved, so the local copy is kept.
                                Continue For
                            End Try
                        End If
                        'Delete the local checkout
                        Try
                            ' Delete errors are ignored here, and a folder left behind is
                            ' revisited by the Local* sweep below.
                            Call DeleteFileHardForCDUser(r.Item("LocalPath"))
                        Catch ex As Exception
                        End Try
                        'And delete the empty folder
                        Try
                            ' The parent is the Local<ticks> folder that FileGetLocal created for
                            ' this single copy.
                            Call DirectoryDeleteForCDUser(System.IO.Path.GetDirectoryName(r.Item("LocalPath")), True)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            Try
                rsCheckouts.Dispose()
            Catch
            End Try
            rsCheckouts = Nothing
        End If
        ' The database object is released before the sweep, which makes no database calls.
        If oData IsNot Nothing Then
            Try
                oData.CloseConnection()
            Catch
            End Try
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
        End If


        Dim cImpersonate As ImpersonationClass = Nothing
        ' The sweep is impersonated only when client document folder security is on; a failed
        ' logon leaves it running as the current identity.
        If UseClientDocumentFolderSecurity = True Then
            cImpersonate = New ImpersonationClass(String.Empty)
            Try
                Call cImpersonate.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
            Catch
            End Try
        End If


        Dim cDirs() As String
        Try
            ' AllDirectories with the Local* pattern also matches nested folders whose names start
            ' with Local; a listing failure yields an empty array, so nothing is swept.
            cDirs = DirectoryGetDirectories(LocalPath, "Local*", SearchOption.AllDirectories)
        Catch ex As Exception
            cDirs = New String() {}
        End Try
        Dim sDir As String
        Dim cFiles() As String
        Dim sFile As String
        For Each sDir In cDirs

            Try
                cFiles = DirectoryGetFiles(sDir)
            Catch
                cFiles = New String() {}
            End Try
            Dim bDeleteFolder As Boolean = True
            For Each sFile In cFiles
                Try
                    ' Attributes are reset to Normal so a read-only flag does not block deletion;
                    ' a file found in use is set back to ReadOnly and keeps its whole folder.
                    Call FileSetAttributes(sFile, IO.FileAttributes.Normal)
                Catch
                End Try
                If FileIsInUse(sFile) Then
                    Try
                        Call FileSetAttributes(sFile, IO.FileAttributes.ReadOnly)
                    Catch
                    End Try
                    bDeleteFolder = False
                End If
            Next

            ' Only folders with no file in use are deleted; exceptions from DeleteFileHard or
            ' DirectoryDelete are not caught here and propagate to the caller.
            If bDeleteFolder Then
                For Each sFile In cFiles
                    Call DeleteFileHard(sFile)
                Next
                Call DirectoryDelete(sDir, True)
            End If

        Next

        ' Reverts the impersonation started for the sweep.
        If cImpersonate IsNot Nothing Then
            Try
                cImpersonate.Dispose()
            Catch
            End Try
            cImpersonate = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Records an exception through KHData.LogError together with the name and version of the
    ''' calling assembly, falling back to the executing assembly when that lookup throws; each step
    ''' swallows its own errors.
    ''' </summary>
    Private Shared Sub LogError(ByVal ex As Exception, Optional ByVal sErrorMessage As String = "")
        Dim oData As KHData = Nothing
        Try
            oData = New KHData()
        Catch
        End Try
        If oData IsNot Nothing Then
            Dim sAssemblyName As String = String.Empty
            Try
                sAssemblyName = System.Reflection.Assembly.GetCallingAssembly().GetName().Name
            Catch
                Try
                    sAssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
                Catch
                End Try
            End Try
            Dim sAssemblyVersion As String = String.Empty
            Try
                sAssemblyVersion = System.Reflection.Assembly.GetCallingAssembly().GetName().Version.ToString()
            Catch
                Try
                    sAssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                Catch
                End Try
            End Try
            Try
                oData.LogError(ex, sErrorMessage, sAssemblyName, sAssemblyVersion)
            Catch
            End Try
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
        End If
    End Sub

End Class

''' <summary>
''' Wraps a Win32 LogonUser call plus WindowsIdentity.Impersonate so callers can run a block of file
''' work as another account and end it with Dispose. The constructor decides from a path whether
''' impersonation is needed and with which credentials. The parameterless StartImpersonation uses
''' that decision, while the three-argument overload always tries with the credentials it is given.
''' </summary>
Friend Class ImpersonationClass
    Implements IDisposable

    Private ImpersonatedIdentity As WindowsIdentity = Nothing
    Private MyImpersonation As WindowsImpersonationContext = Nothing
    ''' <summary>
    ''' Set only by CheckIfMustImpersonate; the parameterless StartImpersonation returns at once
    ''' while it is False.
    ''' </summary>
    Public Property MustImpersonate As Boolean = False
    Private Property ImpersonationUser As String = String.Empty
    Private Property ImpersonationDomain As String = String.Empty
    Private Property ImpersonationPassword As String = String.Empty

    ''' <summary>
    ''' True while an impersonation context is held, from a successful StartImpersonation until
    ''' ClearImpersonation.
    ''' </summary>
    Public ReadOnly Property IsImpersonated As Boolean
        Get
            If MyImpersonation Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Sub StartImpersonation()
        If MustImpersonate = False Then
            Exit Sub
        End If
        Dim bImpersonated As Boolean = False
        Try
            Dim oToken As IntPtr = New IntPtr(0)
            ' Impersonation begins as soon as a non-zero token comes back, but it is kept only if
            ' LogonUser also returned True; otherwise, or on any exception, ClearImpersonation
            ' reverts it immediately.
            Dim bLogon As Boolean = LogonUser(ImpersonationUser, ImpersonationDomain, ImpersonationPassword, 2, 0, oToken)
            If oToken <> IntPtr.Zero Then
                ImpersonatedIdentity = New WindowsIdentity(oToken)
                MyImpersonation = ImpersonatedIdentity.Impersonate
                If bLogon Then
                    bImpersonated = True
                End If
            End If
        Catch
        End Try
        If bImpersonated = False Then
            Call ClearImpersonation()
        End If
    End Sub


    ''' <summary>
    ''' Stores the given credentials, replacing any chosen by the constructor, then logs on and
    ''' impersonates as the parameterless overload does, without checking MustImpersonate.
    ''' </summary>
    Public Sub StartImpersonation(ByVal sImpersonationUser As String, ByVal sImpersonationDomain As String, ByVal sImpersonationPassword As String)
        Dim bImpersonated As Boolean = False
        ImpersonationUser = sImpersonationUser
        ImpersonationDomain = sImpersonationDomain
        ImpersonationPassword = sImpersonationPassword
        Try
            Dim oToken As IntPtr = New IntPtr(0)
            Dim bLogon As Boolean = LogonUser(ImpersonationUser, ImpersonationDomain, ImpersonationPassword, 2, 0, oToken)
            If oToken <> IntPtr.Zero Then
                ImpersonatedIdentity = New WindowsIdentity(oToken)
                MyImpersonation = ImpersonatedIdentity.Impersonate
                If bLogon Then
                    bImpersonated = True
                End If
            End If
        Catch
        End Try
        If bImpersonated = False Then
            Call ClearImpersonation()
        End If
    End Sub

    ''' <summary>
    ''' Client document folder security is checked first, so a path that CheckPath matches under
    ''' both SCWPFolder and PrecedentsFolder uses the client documents account. If neither matches,
    ''' MustImpersonate stays False and the credentials stay empty.
    ''' </summary>
    Private Sub CheckIfMustImpersonate(ByVal sPath As String)
        If NetworkSecurity.UseAnyFolderSecurity = False Then
            Exit Sub
        End If
        If NetworkSecurity.UseClientDocumentFolderSecurity = True AndAlso NetworkSecurity.CheckPath(NetworkSecurity.SCWPFolder, sPath) Then
            MustImpersonate = True
            ImpersonationUser = NetworkSecurity.ClientDocumentsSecurityUser
            ImpersonationDomain = NetworkSecurity.ClientDocumentsSecurityDomain
            ImpersonationPassword = NetworkSecurity.ClientDocumentsSecurityPassword
            Exit Sub
        ElseIf NetworkSecurity.UsePrecedentsFolderSecurity = True AndAlso NetworkSecurity.CheckPath(NetworkSecurity.PrecedentsFolder, sPath) Then
            MustImpersonate = True
            ImpersonationUser = NetworkSecurity.PrecedentsSecurityUser
            ImpersonationDomain = NetworkSecurity.PrecedentsSecurityDomain
            ImpersonationPassword = NetworkSecurity.PrecedentsSecurityPassword
            Exit Sub
        End If
    End Sub


    Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As [String], ByVal lpszDomain As [String], ByVal lpszPassword As [String], ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Boolean

    ''' <summary>
    ''' Undoes the impersonation before disposing its context, then disposes the identity; both are
    ''' set to Nothing, so a repeated call does nothing.
    ''' </summary>
    Private Sub ClearImpersonation()
        If MyImpersonation IsNot Nothing Then
            Try
                Call MyImpersonation.Undo()
            Catch
            End Try
            Try
                MyImpersonation.Dispose()
            Catch
            End Try
            MyImpersonation = Nothing
        End If
        If ImpersonatedIdentity IsNot Nothing Then
            Try
                ImpersonatedIdentity.Dispose()
            Catch
            End Try
            ImpersonatedIdentity = Nothing
        End If
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls no-ops; ClearImpersonation runs only on the first
        ' call with disposing True.
        If Not Me.disposedValue Then
            If disposing Then
                Call ClearImpersonation()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The path only selects credentials; no logon happens until StartImpersonation is called.
    ''' FileGetLocal and ReviewCheckouts pass an empty path and then supply credentials directly.
    ''' </summary>
    Public Sub New(ByVal sPath As String)
        CheckIfMustImpersonate(sPath)
    End Sub

End Class
