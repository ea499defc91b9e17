' Stand-in for the PowerPoint interop types (namespace Microsoft.Office.Interop.PowerPoint) that
' DocItem uses. Application is a plain creatable class and starts no program; a presentation is the
' file's bytes (see Core.vb). The open flags and the save format are accepted and not used: SaveAs
' writes the file as it was read.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpSaveAsFileType
        ppSaveAsDefault = 11
    End Enum

    Public Class Application
        Public ReadOnly Property Presentations As New Presentations

        ''' <summary>Closes every open presentation without saving.</summary>
        Public Sub Quit()
            Presentations.CloseAll()
        End Sub
    End Class

    Public Class Presentations
        Private ReadOnly moOpen As New List(Of Presentation)

        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse,
                             Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse,
                             Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Dim oPres As New Presentation(Me, New OpenFile(FileName))
            moOpen.Add(oPres)
            Return oPres
        End Function

        Friend Sub Remove(ByVal oPres As Presentation)
            moOpen.Remove(oPres)
        End Sub

        Friend Sub CloseAll()
            For Each oPres As Presentation In moOpen.ToArray()
                oPres.Close()
            Next
        End Sub
    End Class

    Public Class Presentation
        Private ReadOnly moOwner As Presentations
        Private ReadOnly moFile As OpenFile

        Friend Sub New(ByVal oOwner As Presentations, ByVal oFile As OpenFile)
            moOwner = oOwner
            moFile = oFile
        End Sub

        ''' <summary>A DocumentProperties, typed Object as in the real interop.</summary>
        Public ReadOnly Property CustomDocumentProperties As Object
            Get
                Return moFile.Properties
            End Get
        End Property

        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault,
                          Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            moFile.SaveAs(FileName)
        End Sub

        Public Sub Close()
            moFile.Close()
            moOwner.Remove(Me)
        End Sub
    End Class

End Namespace
