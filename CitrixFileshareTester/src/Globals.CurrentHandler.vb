' Copies a non-empty handler code onto the given KHData object's CurrentHandlerCode; a Nothing
' object or an empty code does nothing, and any error from the assignment is ignored.
Partial Public Class Globals

    Public Shared Sub SetCurrentHandler(ByVal oKHD As GalvoNix.KHData, ByVal sCurrentHandler As String)
        If (oKHD Is Nothing) Then Exit Sub
        Try
            If (sCurrentHandler Is Nothing) Then Exit Sub
            If String.IsNullOrEmpty(sCurrentHandler) Then Exit Sub
        Catch
            Exit Sub
        End Try

        Try
            oKHD.CurrentHandlerCode = sCurrentHandler
        Catch

        End Try

    End Sub

End Class
