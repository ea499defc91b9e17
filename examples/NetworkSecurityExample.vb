Imports KHNetworkSecurity

''' <summary>
''' Creates a directory in the folder given, copies a file into it, moves it, reads it back and
''' deletes it, all through NetworkSecurity.
''' </summary>
Module NetworkSecurityExample
    Sub Run(ByVal sFolder As String)
        Dim sDirectory As String = IO.Path.Combine(sFolder, "NetworkSecurityExample")
        NetworkSecurity.DirectoryCreate(sDirectory)
        Console.WriteLine("Created " & sDirectory & ": " & NetworkSecurity.DirectoryExists(sDirectory))

        Dim sSource As String = IO.Path.Combine(sFolder, "example.txt")
        NetworkSecurity.FileWriteAllText(sSource, "Example content")
        Dim sCopy As String = IO.Path.Combine(sDirectory, "copy.txt")
        NetworkSecurity.FileCopy(sSource, sCopy, True)
        Dim sMoved As String = IO.Path.Combine(sDirectory, "moved.txt")
        NetworkSecurity.FileMove(sCopy, sMoved)
        Console.WriteLine("Copy left behind: " & NetworkSecurity.FileExists(sCopy))
        Console.WriteLine("Moved file exists: " & NetworkSecurity.FileExists(sMoved) & ", length " & NetworkSecurity.FileLength(sMoved))

        NetworkSecurity.DeleteFileHard(sMoved)
        NetworkSecurity.DeleteFileHard(sSource)
        NetworkSecurity.DirectoryDelete(sDirectory)
        Console.WriteLine("Deleted: " & Not NetworkSecurity.DirectoryExists(sDirectory))
    End Sub
End Module
