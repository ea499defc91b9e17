''' <summary>
''' One example for each library; the first argument names which one runs.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        ' With no arguments the name is empty and falls to the usage text. ToLower makes the name
        ' match regardless of case.
        Dim sWhich As String = If(args.Length > 0, args(0).ToLower, "")
        Select Case sWhich
            Case "galvonix" : GalvoNixExample.Run()
            Case "labels" : CommonControlsExample.Run()
            Case "networksecurity" : NetworkSecurityExample.Run(args(1))
            Case "logon" : ComponentLogonExample.Run(args(1))
            Case "calvoto" : CalvoToExample.Run(args(1), args(2), args(3), args(4))
            Case Else
                Console.WriteLine("Usage: Examples.exe galvonix | labels | networksecurity FOLDER | logon APPLICATION | calvoto SERVERURL USER PASSWORD TEXT")
                Return 1
        End Select
        ' The exit code is 0 when an example ran and 1 when the usage was shown.
        Return 0
    End Function
End Module
