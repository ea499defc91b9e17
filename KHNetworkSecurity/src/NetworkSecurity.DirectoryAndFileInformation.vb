' Wraps directory timestamp reads and writes, two folder access-rule adjustments, and a
' file-existence check, each inside an ImpersonationClass scope built from the target path. Every
' timestamp method follows the same steps: construct and start impersonation for the path, reject
' an empty path, make one Directory call, capture any exception, dispose the impersonation object,
' and only then rethrow. The two private access-rule routines act only when the path does not need
' impersonation and the client-document security settings are present. One adds full-control rules
' for the configured account; the other, running as that account, cuts off inheritance and removes
' every other rule. FileExists logs failures of the file lookup and reports them as False.
Imports System.Data.SqlClient
Imports System.IO
Imports GalvoNix.KHConstants
Imports System.Security
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security.Principal

Imports System.Runtime.InteropServices


Partial Public Class NetworkSecurity

#Region "Directory Information Routines"


#Region "Last Access Time"

    ''' <summary>   Directory get last access time.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <returns>   A DateTime.    </returns>
    Public Shared Function DirectoryGetLastAccessTime(ByVal sPath As String) As DateTime
        ' If the Directory call fails, dReturn keeps DateTime's default value, but that value is
        ' never returned because the captured exception is thrown first.
        Dim dReturn As DateTime
        Dim oException As Exception = Nothing
        ' The impersonation object is built before the path is checked, so it is also constructed
        ' and started for a null or empty path, and that branch must dispose it as well.
        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        ' Every exit path below disposes oImp, so the scope begun here ends before the method
        ' returns or throws.
        oImp.StartImpersonation()
        ' For a null or empty path, an exception is created, logged, and stored, the impersonation
        ' is disposed, and the exception is then thrown to the caller.
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                ' The inline Try swallows any logging failure, so a broken logger cannot stop the
                ' disposal that follows.
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                ' Dispose is wrapped so that a failure while ending impersonation cannot replace
                ' the exception that is about to be thrown.
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            ' This line is reached only if creating or storing the exception itself failed,
            ' leaving oException Nothing.
            Return DateTime.MinValue
        End If

        ' The exception is captured rather than allowed to propagate, so the disposal below runs
        ' whether or not the Directory call succeeds.
        Try
            dReturn = Directory.GetLastAccessTime(sPath)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        ' The caller sees the original Directory exception only after the impersonation object has
        ' been disposed.
        If oException IsNot Nothing Then Throw oException
        Return dReturn
    End Function

    ''' <summary>   Directory get last access time UTC.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <returns>   A DateTime.    </returns>
    Public Shared Function DirectoryGetLastAccessTimeUtc(ByVal sPath As String) As DateTime
        ' This has the same capture, dispose, and rethrow shape as DirectoryGetLastAccessTime;
        ' only the Directory call differs.
        Dim dReturn As DateTime
        Dim oException As Exception = Nothing

        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            Return DateTime.MinValue
        End If

        Try
            ' The UTC variant returns the time without local-offset conversion. For a path that
            ' does not exist, the framework returns a fixed placeholder time instead of throwing,
            ' so a missing directory is not reported as an error here.
            dReturn = Directory.GetLastAccessTimeUtc(sPath)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        If oException IsNot Nothing Then Throw oException
        Return dReturn
    End Function

    ''' <summary>   Directory set last access time.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <param name="oDate">    The date.  </param>
    Public Shared Sub DirectorySetLastAccessTime(ByVal sPath As String, ByVal oDate As DateTime)
        Dim oException As Exception = Nothing

        ' The setters open the impersonation scope for the same path they write to, so the write
        ' is made under whatever identity the object selects for that path.
        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            ' A Sub has no default value to return, so this early exit is reached only when
            ' building the exception failed.
            Return
        End If
        Try
            ' The local-time setter treats oDate as local time, and the framework converts it.
            ' DirectorySetLastAccessTimeUtc passes the value as UTC instead.
            Directory.SetLastAccessTime(sPath, oDate)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        If oException IsNot Nothing Then Throw oException
    End Sub

    ''' <summary>   Directory set last access time UTC.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <param name="oDate">    The date.  </param>
    Public Shared Sub DirectorySetLastAccessTimeUtc(ByVal sPath As String, ByVal oDate As DateTime)
        Dim oException As Exception = Nothing

        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            Return
        End If

        Try
            ' oDate is taken as UTC here. Passing a local value would shift the stored time by the
            ' machine's UTC offset.
            Directory.SetLastAccessTimeUtc(sPath, oDate)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        If oException IsNot Nothing Then Throw oException
    End Sub
#End Region

#Region "Last Write Time"

    ''' <summary>   Directory get last write time.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <returns>   A DateTime.    </returns>
    Public Shared Function DirectoryGetLastWriteTime(ByVal sPath As String) As DateTime
        Dim dReturn As DateTime
        Dim oException As Exception = Nothing
        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            Return DateTime.MinValue
        End If

        Try
            ' Errors such as a missing directory or denied access are stored in oException and
            ' rethrown after disposal.
            dReturn = Directory.GetLastWriteTime(sPath)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        If oException IsNot Nothing Then Throw oException
        Return dReturn
    End Function

    ''' <summary>   Directory get last write time UTC.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <returns>   A DateTime.    </returns>
    Public Shared Function DirectoryGetLastWriteTimeUtc(ByVal sPath As String) As DateTime
        Dim dReturn As DateTime
        Dim oException As Exception = Nothing
        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            Return DateTime.MinValue
        End If

        Try
            ' This is the UTC counterpart of DirectoryGetLastWriteTime, and a missing path behaves
            ' the same way as in DirectoryGetLastAccessTimeUtc.
            dReturn = Directory.GetLastWriteTimeUtc(sPath)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        If oException IsNot Nothing Then Throw oException
        Return dReturn
    End Function

    ''' <summary>   Directory set last write time.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <param name="oDate">    The date.  </param>
    Public Shared Sub DirectorySetLastWriteTime(ByVal sPath As String, ByVal oDate As DateTime)
        Dim oException As Exception = Nothing
        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            Return
        End If
        Try
            ' Both write-time setters use the same empty-path guard and disposal order as the
            ' access-time setters.
            Directory.SetLastWriteTime(sPath, oDate)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        If oException IsNot Nothing Then Throw oException
    End Sub

    ''' <summary>   Directory set last write time UTC.    </summary>
    ''' <param name="sPath">    Full pathname of the source file.  </param>
    ''' <param name="oDate">    The date.  </param>
    Public Shared Sub DirectorySetLastWriteTimeUtc(ByVal sPath As String, ByVal oDate As DateTime)
        Dim oException As Exception = Nothing
        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)

        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                Try : LogError(oEx, String.Empty) : Catch : End Try
                oException = oEx
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            If oException IsNot Nothing Then Throw oException
            Return
        End If
        Try
            ' oDate is interpreted as UTC, as in DirectorySetLastAccessTimeUtc.
            Directory.SetLastWriteTimeUtc(sPath, oDate)
        Catch ex As Exception
            oException = ex
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        If oException IsNot Nothing Then Throw oException
    End Sub

#End Region

#Region "Directory Security"

    ''' <summary>
    ''' For finiky NTFS systems that work with EMC compliant hardware 
    ''' the current user operating the application, if not part of the
    ''' client documents owner, cannot set security rules on folders
    ''' that they don't own. This attempts to proactively set the security
    ''' for that CD owner to the system.
    ''' </summary>
    ''' <param name="sPath">Full path of the folder to be secured.</param>
    Private Shared Sub DirectorySetAccessToCDUser(ByVal sPath As String)
        ' The single oException variable carries the failure from either the identity lookup or
        ' the access-rule work to one rethrow point.
        Dim oException As Exception = Nothing
        Dim oImp As ImpersonationClass
        Dim sUser As String = Nothing
        Try
            ' Reading the current Windows identity first means that failing to obtain it aborts
            ' the routine before any path or access-rule work.
            sUser = WindowsIdentity.GetCurrent.Name
        Catch ex As Exception
            oException = ex
        End Try
        If oException IsNot Nothing Then
            Throw oException
        End If

        ' The impersonation object here is only queried for MustImpersonate and is never started.
        oImp = New ImpersonationClass(sPath)
        ' When the path requires impersonation, the routine just disposes the object and returns
        ' without changing anything. Access rules are edited only for paths handled under the
        ' current identity.
        If oImp.MustImpersonate Then
            Try : oImp.Dispose() : Catch : End Try
        Else
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing

            ' The empty-path check happens only on the non-impersonating branch. An empty path is
            ' logged and thrown.
            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim oEx = New Exception("No path specified")
                    Try : LogError(oEx, String.Empty) : Catch : End Try
                    oException = oEx
                Catch
                End Try
                If oException IsNot Nothing Then Throw oException
                Return
            End If

            ' Both the folder-security flag and a non-empty ClientDocumentsSecurityUser must be
            ' set; otherwise the routine returns quietly. Rule matching below compares against
            ' ClientDocumentsSecurityUserName.
            If UseClientDocumentFolderSecurity = False Then
                Return
            End If
            If String.IsNullOrEmpty(ClientDocumentsSecurityUser) Then
                Return
            End If

            Dim oInfo As DirectoryInfo = Nothing
            Dim oSecurity As DirectorySecurity = Nothing
            Try
                oInfo = New DirectoryInfo(sPath)
                Try
                    oSecurity = oInfo.GetAccessControl()
                Catch
                    '
                    ' We can let this fail and it will set the permissions on the branch
                    ' when we go to save it if needed. This is an overcome for allowing
                    ' users like us that can set permissions on our own directories to set
                    ' permissions on the parent.
                    '
                End Try
                '
                ' Check to see if the user already has full control, and if found
                ' simply clear the reference and exit.
                '
                If oSecurity Is Nothing Then
                    ' If reading the folder's security failed, a fresh descriptor is used, so the
                    ' rules added below go onto an empty set instead of being merged with the
                    ' folder's existing rules.
                    oSecurity = New DirectorySecurity
                End If
                Dim oRules As AuthorizationRuleCollection = Nothing
                If oSecurity IsNot Nothing Then
                    Try
                        ' Only explicit rules are requested, and inherited rules are excluded.
                        ' Identities are translated to NTAccount, so their names can be compared
                        ' as strings with the configured account name.
                        oRules = oSecurity.GetAccessRules(True, False, GetType(NTAccount))
                    Catch ex As Exception
                    End Try
                End If

                If oRules IsNot Nothing AndAlso oRules.Count > 0 Then
                    Dim iCount As Integer = oRules.Count

                    ' The loop walks the collection from last to first; with three rules it visits
                    ' indexes 2, 1, then 0.
                    While iCount > 0
                        iCount -= 1
                        Dim oRule As AccessRule = Nothing
                        Try
                            oRule = TryCast(oRules(iCount), AccessRule)
                        Catch
                        End Try

                        If oRule IsNot Nothing Then
                            ' A rule counts as existing access only if all four tests pass: the
                            ' name matches, the rule is Allow, it is a file-system rule, and its
                            ' rights equal FullControl exactly. A Deny rule or a Modify-only rule
                            ' for the same account does not stop the add.
                            If oRule.IdentityReference.Value = ClientDocumentsSecurityUserName _
                                AndAlso oRule.AccessControlType = AccessControlType.Allow _
                                AndAlso TypeOf (oRule) Is FileSystemAccessRule _
                                AndAlso CType(oRule, FileSystemAccessRule).FileSystemRights = FileSystemRights.FullControl Then

                                ' We found the user already set up
                                oSecurity = Nothing
                                oInfo = Nothing
                                ' An existing full-control rule means nothing is written, so
                                ' repeated calls do not stack duplicate rules.
                                Return
                            End If
                        End If
                    End While
                End If
                ' The first rule has no inheritance and applies only to the folder itself. The
                ' second is InheritOnly with container and object inheritance, so it applies to
                ' subfolders and files but not the folder. Together they grant full control over
                ' the folder and everything beneath it.
                oSecurity.AddAccessRule(New FileSystemAccessRule(ClientDocumentsSecurityUserName, FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow))
                oSecurity.AddAccessRule(New FileSystemAccessRule(ClientDocumentsSecurityUserName, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))
                ' The updated descriptor is written back. Any failure from building or writing the
                ' rules is captured and rethrown after the references are cleared.
                oInfo.SetAccessControl(oSecurity)
            Catch ex As Exception
                oException = ex
            End Try
            oSecurity = Nothing
            oInfo = Nothing
            If oException IsNot Nothing Then
                Throw oException
            End If
        End If
    End Sub

    ''' <summary>
    ''' For finiky NTFS systems that work with EMC compliant hardware 
    ''' the current user operating the application, if not part of the
    ''' client documents owner, cannot set security rules on folders
    ''' that they don't own. This set up the reverse restriction.
    ''' </summary>
    ''' <param name="sPath">Full path of the folder to be secured.</param>
    Private Shared Sub DirectoryRestrictAccessToCDUser(ByVal sPath As String)
        Dim oException As Exception = Nothing
        Dim oImp As ImpersonationClass = Nothing
        Dim sUser As String = Nothing
        Try
            sUser = WindowsIdentity.GetCurrent.Name
        Catch ex As Exception
            oException = ex
        End Try
        If oException IsNot Nothing Then
            Throw oException
        End If
        ' As in DirectorySetAccessToCDUser, this object only decides whether the routine proceeds
        ' and is disposed straight away.
        oImp = New ImpersonationClass(sPath)
        If oImp.MustImpersonate Then
            Try : oImp.Dispose() : Catch : End Try
        Else
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing

            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim oEx = New Exception("No path specified")
                    Try : KHNetworkSecurity.NetworkSecurity.LogError(oEx, String.Empty) : Catch : End Try
                    oException = oEx
                Catch
                End Try
                If oException IsNot Nothing Then Throw oException
                Return
            End If

            If UseClientDocumentFolderSecurity = False Then
                Return
            End If
            If String.IsNullOrEmpty(ClientDocumentsSecurityUser) Then
                Return
            End If

            ' A second impersonation object runs as the configured account, using its domain and
            ' password. The read, the rule removal, and the write-back are all performed as that
            ' account.
            oImp = New ImpersonationClass(String.Empty)
            oImp.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)

            Dim oInfo As DirectoryInfo = Nothing
            Dim oSecurity As DirectorySecurity = Nothing
            Try
                oInfo = New DirectoryInfo(sPath)
                Try
                    oSecurity = oInfo.GetAccessControl()
                Catch
                    '
                    ' We can let this fail and it will set the permissions on the branch
                    ' when we go to save it if needed. This is an overcome for allowing
                    ' users like us that can set permissions on our own directories to set
                    ' permissions on the parent.
                    '
                End Try
                '
                ' Keep the user's full control rule and remove every other rule.
                '
                If oSecurity Is Nothing Then
                    oSecurity = New DirectorySecurity
                End If
                Dim oRules As AuthorizationRuleCollection = Nothing
                If oSecurity IsNot Nothing Then
                    ' SetAccessRuleProtection(True, False) blocks inheritance from the parent and
                    ' discards the inherited rules instead of copying them, so the written
                    ' descriptor no longer depends on the parent folder.
                    oSecurity.SetAccessRuleProtection(True, False)
                    Try
                        ' This call asks for both explicit and inherited rules, again translated
                        ' to account names for comparison.
                        oRules = oSecurity.GetAccessRules(True, True, GetType(NTAccount))
                    Catch ex As Exception

                    End Try
                End If

                If oRules IsNot Nothing AndAlso oRules.Count > 0 Then
                    Dim iCount As Integer = oRules.Count

                    While iCount > 0
                        iCount -= 1
                        Dim oRule As AccessRule = Nothing
                        Try
                            oRule = TryCast(oRules(iCount), AccessRule)
                        Catch
                        End Try

                        If oRule IsNot Nothing Then
                            ' Each rule is deleted by default, and only an exact full-control
                            ' Allow rule for the configured name is kept. For example, with rules
                            ' for Administrators (FullControl), Users (Read), and the configured
                            ' account (FullControl), the first two are removed. If no rule
                            ' matches, every rule is removed.
                            Dim bDelete As Boolean = True
                            If oRule.IdentityReference.Value = ClientDocumentsSecurityUserName _
                                AndAlso oRule.AccessControlType = AccessControlType.Allow _
                                AndAlso TypeOf (oRule) Is FileSystemAccessRule _
                                AndAlso CType(oRule, FileSystemAccessRule).FileSystemRights = FileSystemRights.FullControl Then
                                ' We found the user already set up
                                bDelete = False
                            End If
                            If bDelete = True Then
                                ' If a rule is not a FileSystemAccessRule, this cast throws. The
                                ' outer Catch stores that exception, and SetAccessControl is
                                ' skipped.
                                oSecurity.RemoveAccessRule(CType(oRule, FileSystemAccessRule))
                            End If
                        End If
                    End While
                End If
                ' The protected, filtered descriptor replaces the folder's access rules while the
                ' code is still running as the configured account.
                oInfo.SetAccessControl(oSecurity)

            Catch ex As Exception
                oException = ex
            End Try
            oSecurity = Nothing
            oInfo = Nothing
            Try
                ' The impersonation is disposed before any stored exception is rethrown, so the
                ' caller never receives control while the configured account is still in effect.
                oImp.Dispose()
            Catch
            End Try
            oImp = Nothing
            If oException IsNot Nothing Then
                Throw oException
            End If
        End If
    End Sub
#End Region

#End Region

#Region "File Information Routines"

    Public Shared Function FileExists(ByVal sPath As String) As Boolean
        Dim bReturn As Boolean
        ' A null or empty path and the literal "about:blank" return False before any impersonation
        ' object is created.
        If String.IsNullOrEmpty(sPath) Then Return False
        If sPath = "about:blank" Then Return False

        ' From here on, every return path disposes the impersonation object before leaving.
        Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
        Dim oInfo As System.IO.FileInfo
        oImp.StartImpersonation()
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oEx = New Exception("No path specified")
                LogError(oEx, String.Empty)
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            Return False
        End If
        Try
            ' Building a FileInfo can throw for malformed or overlong paths. Such a path is logged
            ' with context and reported as not existing.
            oInfo = New System.IO.FileInfo(sPath)
        Catch ex As Exception
            Try
                ' The log entry includes the operation and path. If that call fails, a bare log
                ' without context is tried, and a failure of that second attempt is swallowed.
                LogError(ex, "FileExists, New FileInfo: " & sPath)
            Catch
                Try : LogError(ex, String.Empty) : Catch : End Try
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            Return False
        End Try
        Try
            ' Refresh reloads the file's state, so Exists reflects the disk at this moment rather
            ' than a cached snapshot.
            oInfo.Refresh()
        Catch ex As Exception
            Try
                LogError(ex, "FileExists, oInfo.Refresh: " & sPath)
            Catch
                Try : LogError(ex, String.Empty) : Catch : End Try
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            Return False
        End Try

        ' bReturn is reset to False so that it cannot carry a stale True into the Exists read.
        bReturn = False

        Try
            ' FileInfo.Exists is False for a missing file and also when the path names a
            ' directory, so directories are reported as not existing.
            bReturn = oInfo.Exists
        Catch ex As Exception
            Try
                LogError(ex, "FileExists: oInfo.Exists - " & sPath)
            Catch
                Try : LogError(ex, String.Empty) : Catch : End Try
            End Try
            If oImp IsNot Nothing Then
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
            End If
            Return False
        End Try

        If oImp IsNot Nothing Then
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing
        End If
        ' Only the value read from Exists leaves the method; the FileInfo reference is dropped
        ' before returning.
        oInfo = Nothing
        Return bReturn
    End Function

#End Region

End Class
