''' <summary>
''' Checks that Encrypt changes the text and that Decrypt of its result gives the original text
''' back.
''' </summary>
Public Class EncryptionTests
    <Fact>
    Public Sub EncryptThenDecryptGivesTheTextBack()
        Dim sCipher As String = GalvoNix.Encryption.Encrypt("handler secret")
        Assert.NotEqual("handler secret", sCipher)
        Assert.Equal("handler secret", GalvoNix.Encryption.Decrypt(sCipher))
    End Sub
End Class
