''' <summary>
''' Builds KHData and prints what its configuration search found, or its error.
''' </summary>
Module GalvoNixExample
    Sub Run()
        Using oData As New GalvoNix.KHData()
            If oData.KHErrorCode() <> 0 Then
                Console.WriteLine("Error " & oData.KHErrorCode() & ": " & oData.KHError())
                Return
            End If
            Console.WriteLine("Console:  " & oData.EvlavelConsole())
            Console.WriteLine("Exe path: " & oData.EvlavelExePath())
            Console.WriteLine("Server:   " & oData.EvlavelServer())
            Console.WriteLine("Database: " & oData.EvlavelDatabase())
        End Using
    End Sub
End Module
