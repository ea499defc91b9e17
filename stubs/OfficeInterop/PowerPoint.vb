' Stand-in for the PowerPoint interop types (namespace Microsoft.Office.Interop.PowerPoint) that
' DocItem uses. Application is a plain creatable class and starts no program; a presentation is the
' file's bytes (see Core.vb). The open flags and the save format are accepted and not used: SaveAs
' writes the file as it was read. Nothing is kept open, so Close and Quit have nothing to do.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpSaveAsFileType
        ppSaveAsDefault = 11
    End Enum

    Public Class Application
        Public ReadOnly Property Presentations As New Presentations

        Public Sub Quit()
        End Sub
    End Class

    Public Class Presentations
        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse,
                             Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse,
                             Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Return New Presentation(New OpenFile(FileName))
        End Function
    End Class

    Public Class Presentation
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

        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault,
                          Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            moFile.SaveAs(FileName)
        End Sub

        Public Sub Close()
        End Sub
    End Class

End Namespace
