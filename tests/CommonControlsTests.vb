''' <summary>
''' Checks the default text of three fee-earner labels, two read from SharedProc and one from a new
''' OptionalComponentSettings.
''' </summary>
Public Class CommonControlsTests
    <Fact>
    Public Sub FeeEarnerLabelsFallBackToTheDefaultWhenNoSettingsCanBeRead()
        Assert.Equal("Fee Earner", KHCommonControls.SharedProc.FeeEarnerLabel)
        Assert.Equal("FE", KHCommonControls.SharedProc.FELabel)
        Assert.Equal("F/e", New KHCommonControls.OptionalComponentSettings().FSlashELabel)
    End Sub
End Class
