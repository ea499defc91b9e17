Public Class CitrixFileshareTesterTests
    <Fact>
    Public Sub GetSQLStatementFillsTheValuesWithQuotesDoubled()
        Assert.Equal("[dbo].[ky_NETSetSettings] 'FileSharingRootFolderName', 'O''Brien'", CitrixFileshareTester.ResCode.GetSQLStatement("SetSettings", "FileSharingRootFolderName", "O'Brien"))
    End Sub

    <Fact>
    Public Sub CredentialsComeBackFromTheirEncryptedForm()
        Dim oLogon As New CitrixFileshareTester.KHFSHandlerLogon With {.ClientID = "client", .ClientSecret = "secret", .UserID = "user", .Password = "pass"}
        Assert.NotEqual("pass", oLogon.EncryptedPassword)
        Dim oRead As New CitrixFileshareTester.KHFSHandlerLogon With {.EncryptedClientID = oLogon.EncryptedClientID, .EncryptedClientSecret = oLogon.EncryptedClientSecret, .EncryptedUserID = oLogon.EncryptedUserID, .EncryptedPassword = oLogon.EncryptedPassword}
        Assert.Equal({"client", "secret", "user", "pass"}, {oRead.ClientID, oRead.ClientSecret, oRead.UserID, oRead.Password})
    End Sub

    <Fact>
    Public Sub AnUndecryptableCredentialIsCleared()
        Dim oLogon As New CitrixFileshareTester.KHFSHandlerLogon With {.Password = "pass"}
        oLogon.EncryptedPassword = "not a cipher"
        Assert.Equal("", oLogon.EncryptedPassword)
        Assert.Equal("", oLogon.Password)
    End Sub
End Class
