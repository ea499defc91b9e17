' Stand-in for the Excel interop types (namespace Microsoft.Office.Interop.Excel) that DocItem
' uses. Application is a plain creatable class and starts no program; a workbook is the file's
' bytes (see Core.vb).
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        ''' <summary>Closes every open workbook without saving.</summary>
        Public Sub Quit()
            Workbooks.CloseAll()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly moOpen As New List(Of Workbook)

        Public Function Open(ByVal Filename As String) As Workbook
            Dim oBook As New Workbook(Me, New OpenFile(Filename))
            moOpen.Add(oBook)
            Return oBook
        End Function

        Friend Sub Remove(ByVal oBook As Workbook)
            moOpen.Remove(oBook)
        End Sub

        Friend Sub CloseAll()
            For Each oBook As Workbook In moOpen.ToArray()
                oBook.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly moOwner As Workbooks
        Private ReadOnly moFile As OpenFile

        Friend Sub New(ByVal oOwner As Workbooks, ByVal oFile As OpenFile)
            moOwner = oOwner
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

        ''' <summary>Closes the workbook; nothing is saved (the stand-in never changes the file).</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            moFile.Close()
            moOwner.Remove(Me)
        End Sub
    End Class

End Namespace
