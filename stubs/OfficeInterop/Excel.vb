' Stand-in for the Excel interop types (namespace Microsoft.Office.Interop.Excel) that DocItem
' uses. Application is a plain creatable class and starts no program; a workbook is the file's
' bytes (see Core.vb). Nothing is kept open, so Close and Quit have nothing to do.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(ByVal Filename As String) As Workbook
            Return New Workbook(New OpenFile(Filename))
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly moFile As OpenFile

        Friend Sub New(ByVal oFile As OpenFile)
            moFile = oFile
        End Sub

        ''' <summary>A DocumentProperties, typed Object as in the real interop.</summary>
        Public ReadOnly Property CustomDocumentProperties As Object
            Get
                Return moFile.Properties
            End Get
        End Property

        Public Sub SaveAs(ByVal Filename As Object)
            moFile.SaveAs(CStr(Filename))
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        End Sub
    End Class

End Namespace
