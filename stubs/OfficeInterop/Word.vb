' Stand-in for the Word interop types (namespace Microsoft.Office.Interop.Word) that DocItem uses.
' Application is a plain creatable class and starts no program. A document is the file's bytes
' (see Core.vb); it has one story, the main text, and no fields, so Fields.Update has nothing to do.
' Nothing is kept open, so Close and Quit have nothing to do.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Public Enum WdStoryType
        wdMainTextStory = 1
    End Enum

    Public Class Application
        Public ReadOnly Property Documents As New Documents

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Documents
        Public Function Open(ByVal FileName As Object) As Document
            Return New Document(New OpenFile(CStr(FileName)))
        End Function
    End Class

    Public Class Document
        Private ReadOnly moFile As OpenFile

        Friend Sub New(ByVal oFile As OpenFile)
            moFile = oFile
            StoryRanges = New StoryRanges(New Range())
        End Sub

        ''' <summary>A DocumentProperties, typed Object as in the real interop.</summary>
        Public ReadOnly Property CustomDocumentProperties As Object
            Get
                Return moFile.Properties
            End Get
        End Property

        Public ReadOnly Property StoryRanges As StoryRanges

        Public Sub SaveAs(ByVal FileName As Object)
            moFile.SaveAs(CStr(FileName))
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        End Sub
    End Class

    ''' <summary>The first range of each story type in the document.</summary>
    Public Class StoryRanges
        Implements IEnumerable(Of Range)

        Private ReadOnly moRanges As List(Of Range)

        Friend Sub New(ParamArray oRanges() As Range)
            moRanges = New List(Of Range)(oRanges)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Range) Implements IEnumerable(Of Range).GetEnumerator
            Return moRanges.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Range
        Public ReadOnly Property Fields As New Fields
        Public ReadOnly Property StoryType As WdStoryType = WdStoryType.wdMainTextStory
        ''' <summary>The next range of the same story type, or Nothing.</summary>
        Public ReadOnly Property NextStoryRange As Range = Nothing
    End Class

    Public Class Fields
        ''' <summary>Updates the fields; returns 0 when no field failed.</summary>
        Public Function Update() As Integer
            Return 0
        End Function
    End Class

End Namespace
