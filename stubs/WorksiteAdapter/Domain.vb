' Stand-in for the document-management adapter: the input, output, document and profile types
' (namespace PbsKeyhouseIntegration.Domain) that IManageHandler builds and reads. See
' WorksiteAdapter.vb for how they are stored.
Namespace Domain

    Public Enum ProfileAttribute
        Type
        ClassId
        Author
        [Operator]
        Description
        Custom4
        Custom5
    End Enum

    ''' <summary>Profile values of a document, each attribute once.</summary>
    Public Class ProfileDataItems
        Inherits Dictionary(Of ProfileAttribute, String)
    End Class

    Public Class ImportDocumentInput
        Public Property DatabaseName As String = String.Empty
        Public Property FilePath As String = String.Empty
        Public Property ProfileAttributes As ProfileDataItems
        Public Property DestinationFolderPath As String = String.Empty
        ''' <summary>Kept and not used: the stand-in never shows a dialog.</summary>
        Public Property ShowFileSaveDialog As Boolean
        Public Property WindowHandle As Integer
    End Class

    Public Class SearchDocumentsByClientAndMatterInput
        Public Property Database As String = String.Empty
        Public Property ClientId As String = String.Empty
        Public Property MatterId As String = String.Empty
    End Class

    Public Class GetCopyInput
        Public Property DocumentId As String = String.Empty
        Public Property LatestVersion As Boolean
        ''' <summary>The folder the copy is put in.</summary>
        Public Property Path As String = String.Empty
    End Class

    Public Class GetCopyOutput
        Public Property FilePath As String = String.Empty
    End Class

    Public Class CheckOutDocumentInput
        Public Property DocumentId As String = String.Empty
        Public Property IntegratedCheckout As Boolean
        Public Property LatestVersion As Boolean
    End Class

    Public Class CheckOutDocumentOutput
        Public Property FilePath As String = String.Empty
    End Class

    Public Class Document
        Public Property Id As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property FileModifyDate As Date
        Public Property TypeId As String = String.Empty
        Public Property ClassId As String = String.Empty
        Public Property Custom13 As String = String.Empty
        Public Property Custom14 As String = String.Empty
        Public Property Custom15 As String = String.Empty
        Public Property Custom21 As Date?
    End Class

    Public Class Documents
        Inherits List(Of Document)
    End Class

End Namespace
