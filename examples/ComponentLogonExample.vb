Imports ComponentLogon

''' <summary>
''' Logs the handler on under the application name given and prints the outcome.
''' </summary>
Module ComponentLogonExample
    Sub Run(ByVal sApplicationName As String)
        Dim bLoggedOn As Boolean = LogonHandler.LogonToKeyhouse(sApplicationName)
        Console.WriteLine("Logged on:   " & bLoggedOn)
        Console.WriteLine("sHandler:    " & LogonHandler.sHandler)
        Console.WriteLine("nPrivileges: " & LogonHandler.nPrivileges)
    End Sub
End Module
