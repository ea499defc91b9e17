' Grants and revokes NTFS access rules on a file, or on the folder that holds it, while an
' ImpersonationClass instance is active. Most methods first read the caller's Windows account
' name, then start impersonation, reject an empty path by logging and throwing, and change rules
' only when IsImpersonated is True. Errors are kept in a local variable so that the impersonation
' object is always disposed before the kept exception is rethrown. The folder methods pick how to
' impersonate from LocalPath and UseClientDocumentFolderSecurity, while the file methods always
' impersonate with the path alone.
Imports GalvoNix
Imports System.Security
Imports System.Security.Principal
Imports System.IO

Partial Public Class NetworkSecurity
    ''' <summary>
    ''' Grants the current user full control of the file at the given path
    ''' </summary>
    Public Shared Sub FileGetAccess(ByVal sPath As String)
        ''Saving the current exception state.
        Dim ex As Exception = Nothing

        Dim identName As String = Nothing
        Try
            ' The name is read before impersonation starts, so the rule added later names the
            ' account that called this method, not the impersonated one.
            identName = WindowsIdentity.GetCurrent.Name
        Catch ex2 As Exception
            ex = ex2
        End Try

        If ex IsNot Nothing Then
            Throw ex
        End If

        ' Impersonation is started before the path is checked, so the empty-path branch below must
        ' dispose it before throwing.
        Dim oImpersonateDomainUser As ImpersonationClass
        oImpersonateDomainUser = New ImpersonationClass(sPath)
        oImpersonateDomainUser.StartImpersonation()

        ' An empty path is logged, and a logging failure is ignored. The impersonation is then
        ' disposed and "No path specified" is thrown to the caller.
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex2 As New Exception("No path specified")
                Try
                    LogError(ex2, String.Empty)
                Catch
                End Try
                ex = ex2
            Catch
            End Try
            If oImpersonateDomainUser IsNot Nothing Then
                Try
                    oImpersonateDomainUser.Dispose()
                Catch
                End Try
                oImpersonateDomainUser = Nothing
            End If
            If ex IsNot Nothing Then
                Throw ex
            End If
            Exit Sub
        End If

        ' With no account name there is no rule to add, so the method only disposes the
        ' impersonation and returns.
        If Not identName Is Nothing AndAlso Not String.IsNullOrEmpty(identName) Then
            Dim fiFile As FileInfo = Nothing
            Dim fs As Security.AccessControl.FileSecurity = Nothing
            Try
                ' When impersonation did not take effect, the file is left untouched and no error
                ' is raised.
                If oImpersonateDomainUser.IsImpersonated = True Then
                    fiFile = New FileInfo(sPath)
                    Try
                        ' If the current ACL cannot be read, an empty FileSecurity is used
                        ' instead, so only the new rule is written.
                        fs = fiFile.GetAccessControl
                    Catch
                    End Try
                    If fs Is Nothing Then
                        fs = New Security.AccessControl.FileSecurity
                    End If

                    ' No inheritance or propagation flags are set, so FullControl applies to this
                    ' file alone.
                    fs.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(identName, Security.AccessControl.FileSystemRights.FullControl, Security.AccessControl.InheritanceFlags.None, Security.AccessControl.PropagationFlags.None, Security.AccessControl.AccessControlType.Allow))

                    fiFile.SetAccessControl(fs)
                End If
            Catch EX2 As Exception
                ' The error is only recorded here, so the disposal below still runs before it is
                ' thrown.
                ex = ex2
            End Try
            fs = Nothing
            fiFile = Nothing
        End If


        If oImpersonateDomainUser IsNot Nothing Then
            Try
                oImpersonateDomainUser.Dispose()
            Catch
            End Try
            oImpersonateDomainUser = Nothing
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub
    ''' <summary>
    ''' Grants the caller Modify on the folder that contains sPath rather than on the file itself.
    ''' </summary>
    Public Shared Sub FileGetFolderAccess(ByVal sPath As String)
        ''Saving the current exception state.
        Dim ex As Exception = Nothing

        Dim identName As String = Nothing
        Try
            identName = WindowsIdentity.GetCurrent.Name
        Catch ex2 As Exception
            ex = ex2
        End Try
        If ex IsNot Nothing Then
            Throw ex
        End If

        Dim oImpersonateDomainUser As ImpersonationClass = Nothing

        ' The impersonation depends on the path. An empty path or an unset LocalPath impersonates
        ' by path. A path under LocalPath uses the client-documents account or no impersonation at
        ' all. Any other path impersonates by path. For example, LocalPath "C:\Docs" and sPath
        ' "c:\docs\a.txt" match at index 0 after lowering, so this counts as a local file.
        If String.IsNullOrEmpty(sPath) Then
            oImpersonateDomainUser = New ImpersonationClass(sPath)
            oImpersonateDomainUser.StartImpersonation()
        Else
            If String.IsNullOrEmpty(LocalPath) Then      '''If the local path not set, do not do it again.
                oImpersonateDomainUser = New ImpersonationClass(sPath)
                oImpersonateDomainUser.StartImpersonation()
            Else
                If sPath.ToLower.IndexOf(LocalPath.ToLower) = 0 Then          ''''''''file is a "local" client file 

                    If UseClientDocumentFolderSecurity Then
                        ' The path is not passed here. The configured client-documents user,
                        ' domain and password are used for impersonation instead.
                        oImpersonateDomainUser = New ImpersonationClass(String.Empty)
                        oImpersonateDomainUser.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
                    End If
                Else
                    oImpersonateDomainUser = New ImpersonationClass(sPath)
                    oImpersonateDomainUser.StartImpersonation()
                End If
            End If
        End If


        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex2 As New Exception("No path specified")
                Try
                    LogError(ex2, String.Empty)
                Catch
                End Try
                ex = ex2
            Catch
            End Try
            If oImpersonateDomainUser IsNot Nothing Then
                Try
                    oImpersonateDomainUser.Dispose()
                Catch
                End Try
                oImpersonateDomainUser = Nothing
            End If
            If ex IsNot Nothing Then
                Throw ex
            End If
            Exit Sub
        End If

        If Not identName Is Nothing AndAlso Not String.IsNullOrEmpty(identName) Then
            Dim di As DirectoryInfo = Nothing
            Dim ds As Security.AccessControl.DirectorySecurity = Nothing
            Try
                ' A local path with client-document folder security off has no impersonation
                ' object, and nothing is granted for it.
                If oImpersonateDomainUser IsNot Nothing AndAlso oImpersonateDomainUser.IsImpersonated = True Then
                    ' Any failure from building the folder path through SetAccessControl is caught
                    ' by the inner handler and discarded, so a failed grant raises no error from
                    ' this method.
                    Try
                        ' The parent folder is used, so "C:\Docs\a.txt" gives "C:\Docs".
                        di = New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(sPath))
                        Try
                            ds = di.GetAccessControl()
                        Catch
                        End Try

                        If ds Is Nothing Then
                            ds = New Security.AccessControl.DirectorySecurity
                        End If

                        ' Add a new access rule that we want. You can remove any access rules by calling the RemoveAccessRule method on ds.
                        ds.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(identName, Security.AccessControl.FileSystemRights.Modify, Security.AccessControl.InheritanceFlags.ContainerInherit, Security.AccessControl.PropagationFlags.None, Security.AccessControl.AccessControlType.Allow))
                        ' The first rule gives Modify on the folder and its subfolders. This
                        ' inherit-only rule passes Modify to files in the folder without applying
                        ' to the folder itself, so together they cover the folder, its subfolders
                        ' and its files.
                        ds.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(identName, Security.AccessControl.FileSystemRights.Modify, Security.AccessControl.InheritanceFlags.ObjectInherit, Security.AccessControl.PropagationFlags.InheritOnly, Security.AccessControl.AccessControlType.Allow))

                        di.SetAccessControl(ds)
                    Catch ex2 As Exception
                    End Try
                End If
            Catch EX2 As Exception
                ' Only errors thrown outside the inner handler, such as from the IsImpersonated
                ' check, reach here and are rethrown after disposal.
                ex = ex2
            End Try
            ds = Nothing
            di = Nothing
        End If


        If oImpersonateDomainUser IsNot Nothing Then
            Try
                oImpersonateDomainUser.Dispose()
            Catch
            End Try
            oImpersonateDomainUser = Nothing
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub
    ''' <summary>
    ''' Removes the explicit access rules from the file for every account, not just the caller's.
    ''' Unlike the other methods, it does not read an account name.
    ''' </summary>
    Public Shared Sub FileRevokeAccess(ByVal sPath As String)
        ''Saving the current exception state.
        Dim ex As Exception = Nothing

        If ex IsNot Nothing Then
            Throw ex
        End If

        ' The impersonation is built from the path and started before the empty-path check, which
        ' disposes it on that branch.
        Dim oImpersonateDomainUser As New ImpersonationClass(sPath)
        oImpersonateDomainUser.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex2 As New Exception("No path specified")
                Try
                    LogError(ex2, String.Empty)
                Catch
                End Try
                ex = ex2
            Catch
            End Try
            If oImpersonateDomainUser IsNot Nothing Then
                Try
                    oImpersonateDomainUser.Dispose()
                Catch
                End Try
                oImpersonateDomainUser = Nothing
            End If
            If ex IsNot Nothing Then
                Throw ex
            End If
            Exit Sub
        End If

        Dim fiFile As FileInfo = Nothing
        Dim fs As Security.AccessControl.FileSecurity = Nothing
        Try
            If oImpersonateDomainUser.IsImpersonated = True Then
                fiFile = New FileInfo(sPath)

                Dim ar As Security.AccessControl.AuthorizationRuleCollection = Nothing
                Try
                    fs = fiFile.GetAccessControl
                Catch
                End Try
                If fs IsNot Nothing Then
                    Try
                        ' Only explicit rules are read, not inherited ones, with identities given
                        ' as NTAccount names. Inherited entries therefore remain after the revoke.
                        ar = fs.GetAccessRules(True, False, GetType(Security.Principal.NTAccount))
                    Catch ex2 As Exception

                    End Try
                End If
                If ar IsNot Nothing AndAlso ar.Count > 0 Then
                    Dim nIndex As Integer
                    ' The loop counts down from Count to 0, visiting indexes Count-1 through 0.
                    ' With three rules it reads indexes 2, 1 and 0.
                    nIndex = ar.Count
                    While nIndex > 0
                        nIndex -= 1
                        Dim oRule As Security.AccessControl.AccessRule = Nothing
                        Try
                            oRule = TryCast(ar(nIndex), Security.AccessControl.AccessRule)
                        Catch
                        End Try
                        If oRule IsNot Nothing Then
                            ' Each rule read from a FileSecurity is cast to FileSystemAccessRule
                            ' and removed from fs. The collection ar is a separate result, so
                            ' removing from fs does not shift its indexes.
                            fs.RemoveAccessRule(DirectCast(oRule, Security.AccessControl.FileSystemAccessRule))
                        End If
                    End While
                End If
                ' The ACL is written back whenever it was read, even when no rule was found to
                ' remove.
                If fs IsNot Nothing Then
                    fiFile.SetAccessControl(fs)
                End If
            End If
        Catch EX2 As Exception
            ' Errors from reading, removing or writing rules are held here and thrown after the
            ' impersonation is disposed.
            ex = ex2
        End Try
        fs = Nothing
        fiFile = Nothing


        If oImpersonateDomainUser IsNot Nothing Then
            Try
                oImpersonateDomainUser.Dispose()
            Catch
            End Try
            oImpersonateDomainUser = Nothing
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub
    ''' <summary>
    ''' Removes the caller's explicit rules from the folder that contains sPath, undoing
    ''' FileGetFolderAccess. It uses the same choice of impersonation.
    ''' </summary>
    Public Shared Sub FileRevokeFolderAccess(ByVal sPath As String)
        ''Saving the current exception state.
        Dim ex As Exception = Nothing

        Dim identName As String = Nothing
        Try
            identName = WindowsIdentity.GetCurrent.Name
        Catch ex2 As Exception
            ex = ex2
        End Try
        If ex IsNot Nothing Then
            Throw ex
        End If

        Dim oImpersonateDomainUser As ImpersonationClass = Nothing

        ' The same three-way choice is made as in FileGetFolderAccess. A local path with
        ' UseClientDocumentFolderSecurity off leaves the object Nothing, and no rules are changed.
        If String.IsNullOrEmpty(sPath) Then
            oImpersonateDomainUser = New ImpersonationClass(sPath)
            oImpersonateDomainUser.StartImpersonation()
        Else
            If String.IsNullOrEmpty(LocalPath) Then      '''If the local path not set, do not do it again.
                oImpersonateDomainUser = New ImpersonationClass(sPath)
                oImpersonateDomainUser.StartImpersonation()
            Else
                If sPath.ToLower.IndexOf(LocalPath.ToLower) = 0 Then          ''''''''file is a "local" client file 

                    If UseClientDocumentFolderSecurity Then
                        oImpersonateDomainUser = New ImpersonationClass(String.Empty)
                        oImpersonateDomainUser.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
                    End If
                Else
                    oImpersonateDomainUser = New ImpersonationClass(sPath)
                    oImpersonateDomainUser.StartImpersonation()
                End If
            End If

        End If


        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim ex2 As New Exception("No path specified")
                Try
                    LogError(ex2, String.Empty)
                Catch
                End Try
                ex = ex2
            Catch
            End Try
            If oImpersonateDomainUser IsNot Nothing Then
                Try
                    oImpersonateDomainUser.Dispose()
                Catch
                End Try
                oImpersonateDomainUser = Nothing
            End If
            If ex IsNot Nothing Then
                Throw ex
            End If
            Exit Sub
        End If

        If Not identName Is Nothing AndAlso Not String.IsNullOrEmpty(identName) Then
            Dim di As DirectoryInfo = Nothing
            Dim ds As Security.AccessControl.DirectorySecurity = Nothing
            Try
                If oImpersonateDomainUser IsNot Nothing AndAlso oImpersonateDomainUser.IsImpersonated = True Then
                    Try
                        ' As with the grant, the folder is taken from the path, so "C:\Docs\a.txt"
                        ' acts on "C:\Docs".
                        di = New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(sPath))
                        Try
                            ds = di.GetAccessControl()
                        Catch
                        End Try

                        Dim ar As Security.AccessControl.AuthorizationRuleCollection = Nothing
                        If ds IsNot Nothing Then
                            Try
                                ' Only explicit rules are listed, named as NTAccount, so the
                                ' account text can be compared with identName below.
                                ar = ds.GetAccessRules(True, False, GetType(Security.Principal.NTAccount))
                            Catch
                            End Try
                        End If
                        If ar IsNot Nothing AndAlso ar.Count > 0 Then
                            Dim nIndex As Integer
                            nIndex = ar.Count
                            While nIndex > 0
                                nIndex -= 1
                                Dim oRule As Security.AccessControl.AccessRule = Nothing
                                Try
                                    oRule = TryCast(ar(nIndex), Security.AccessControl.AccessRule)
                                Catch
                                End Try
                                If oRule IsNot Nothing AndAlso TypeOf oRule Is Security.AccessControl.FileSystemAccessRule Then
                                    ' Only rules whose account text equals identName are removed.
                                    ' Rules for other accounts, and inherited rules, stay on the
                                    ' folder. This removes both Modify rules added by
                                    ' FileGetFolderAccess, since they name the same account.
                                    If oRule.IdentityReference.Value = identName Then
                                        ds.RemoveAccessRule(DirectCast(oRule, Security.AccessControl.FileSystemAccessRule))
                                    End If
                                End If
                            End While
                        End If
                        If ds IsNot Nothing Then
                            ' The folder ACL is written back whenever it was read. A failure here
                            ' is dropped by the inner handler, like the other errors in this
                            ' block.
                            di.SetAccessControl(ds)
                        End If
                    Catch ex2 As Exception
                    End Try
                End If
            Catch EX2 As Exception
                ' Only failures outside the inner handler are kept, to be thrown after the
                ' impersonation is disposed.
                ex = ex2
            End Try
            ds = Nothing
            di = Nothing
        End If


        If oImpersonateDomainUser IsNot Nothing Then
            Try
                oImpersonateDomainUser.Dispose()
            Catch
            End Try
            oImpersonateDomainUser = Nothing
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub
End Class
