''' <summary>
''' Logs the handler on and connects on load, then synchronises the entered matter's folders with
''' the file share.
''' </summary>
Class MainWindow

    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Dim sLogon As String
        Dim sConnect As String
        Try
            sLogon = ComponentLogon.LogonHandler.LogonToKeyhouse("KHFSSyncTester").ToString()
        Catch ex As Exception
            sLogon = ex.Message
        End Try
        Try
            sConnect = ReConnect().ToString()
        Catch ex As Exception
            sConnect = ex.Message
        End Try
        txtStatus.Text = "Logon: " & sLogon & vbCrLf & "Connection: " & sConnect
    End Sub

    Private Sub btnSynchronize_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSynchronize.Click
        IManageHandler.bImanageActive = (chkDMActive.IsChecked = True)
        IManageHandler.IManageServer = txtDMServer.Text
        IManageHandler.IManageDatabase = txtDMDatabase.Text
        IManageHandler.IManageUser = txtDMUser.Text
        IManageHandler.IManagePassword = pwdDMPassword.Password
        ' IsRestAPI keeps its first answer, so it is reset to follow the settings just applied.
        IManageHandler.ResetAPI()
        BusyOrNot.SetBusy()
        Try
            FileSharingGlobals.SynchronizeFolderShares(txtMatterCode.Text, txtMatterDescription.Text, txtClientCode.Text, txtClientName.Text)
        Catch ex As Exception
            txtStatus.Text = ex.Message
        End Try
    End Sub

End Class
