''' <summary>
''' Prints the fee-earner labels that the settings give, or their defaults.
''' </summary>
Module CommonControlsExample
    Sub Run()
        Console.WriteLine("FeeEarnerLabel: " & KHCommonControls.SharedProc.FeeEarnerLabel)
        Console.WriteLine("FELabel:        " & KHCommonControls.SharedProc.FELabel)
        Console.WriteLine("FSlashELabel:   " & KHCommonControls.SharedProc.FSlashELabel)
    End Sub
End Module
