''' <summary>
''' Tests CitrixFileshareTester's SQL statement text, the encrypted credential properties of
''' KHFSHandlerLogon, its logon lookup when the query fails, and folder creation. Only the last test
''' writes to disk, in a temp folder it deletes afterwards.
''' </summary>
Public Class CitrixFileshareTesterTests
    <Fact>
    Public Sub GetSQLStatementFillsTheValuesWithQuotesDoubled()
        ' The statement name gets the [dbo].[ky_NET prefix, each value is quoted and separated by
        ' a comma, and the quote inside O'Brien is doubled.
        Assert.Equal("[dbo].[ky_NETSetSettings] 'FileSharingRootFolderName', 'O''Brien'", CitrixFileshareTester.ResCode.GetSQLStatement("SetSettings", "FileSharingRootFolderName", "O'Brien"))
    End Sub

    <Fact>
    Public Sub CredentialsComeBackFromTheirEncryptedForm()
        Dim oLogon As New CitrixFileshareTester.KHFSHandlerLogon With {.ClientID = "client", .ClientSecret = "secret", .UserID = "user", .Password = "pass"}
        Assert.NotEqual("pass", oLogon.EncryptedPassword)
        ' This object is filled only through the Encrypted properties, so equal plain values show
        ' that each one round-trips.
        Dim oRead As New CitrixFileshareTester.KHFSHandlerLogon With {.EncryptedClientID = oLogon.EncryptedClientID, .EncryptedClientSecret = oLogon.EncryptedClientSecret, .EncryptedUserID = oLogon.EncryptedUserID, .EncryptedPassword = oLogon.EncryptedPassword}
        Assert.Equal({"client", "secret", "user", "pass"}, {oRead.ClientID, oRead.ClientSecret, oRead.UserID, oRead.Password})
    End Sub

    <Fact>
    Public Sub AnUndecryptableCredentialIsCleared()
        Dim oLogon As New CitrixFileshareTester.KHFSHandlerLogon With {.Password = "pass"}
        ' Assigning a value that cannot be decrypted is expected to empty both the encrypted and
        ' the plain form, not keep the earlier password.
        oLogon.EncryptedPassword = "not a cipher"
        Assert.Equal("", oLogon.EncryptedPassword)
        Assert.Equal("", oLogon.Password)
    End Sub

    <Fact>
    Public Sub AFailedLogonLoadIsNotKeptForTheFolder()
        ' With no practice database the logon query fails, as on a lost connection.
        Dim oFirst As Collections.Generic.Dictionary(Of Integer, CitrixFileshareTester.KHFSHandlerLogon) = CitrixFileshareTester.KHFSHandlerLogon.GetKHFSHandlerLogons(9001)
        Assert.Empty(oFirst)
        Assert.False(CitrixFileshareTester.KHFSHandlerLogon.AreThereKHFSHandlerLogons(9001))
        ' A second call is expected to build a new dictionary, so a failed load is not cached for
        ' folder 9001.
        Assert.NotSame(oFirst, CitrixFileshareTester.KHFSHandlerLogon.GetKHFSHandlerLogons(9001))
    End Sub

    <Fact>
    Public Sub CheckAndCreatePathCreatesTheLastFolderAfterADottedOne()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "CheckAndCreatePath" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sRoot)
        ' The path goes through a folder whose name contains a dot before its last part, and the
        ' check is that the last part is still created.
        Dim sFolder As String = Path.Combine(sRoot, "Case") & "\Matter.1\Letters"
        Assert.True(CitrixFileshareTester.Globals.CheckAndCreatePath(sFolder))
        Assert.True(Directory.Exists(sFolder))
        Directory.Delete(sRoot, True)
    End Sub
End Class
