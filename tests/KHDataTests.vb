''' <summary>
''' Checks that a new KHData reports error code 3 with its message, an empty console and no
''' connection, then disposes it.
''' </summary>
Public Class KHDataTests
    <Fact>
    Public Sub ConfigurationSearchReportsItsErrorWhenNoConsoleIsFound()
        Using oData As New GalvoNix.KHData()
            Assert.Equal(3, oData.KHErrorCode())
            Assert.Equal("No console found on system. No other errors.", oData.KHError())
            Assert.Equal("", oData.EvlavelConsole())
            Assert.Null(oData.EvlavelConnection())
        End Using
    End Sub
End Class
