' Stand-in for the Office core interop types (namespace Microsoft.Office.Core): the enums and the
' custom document properties that DocItem uses, plus the open file shared by the Word, Excel and
' PowerPoint stand-ins. No host program is started: opening a document reads the file's bytes,
' SaveAs writes those bytes to the new path unchanged, and custom properties live only while the
' document is open (they are not written into the file). Closing and quitting have nothing to do.
Imports System.IO

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoTriStateMixed = -2
    End Enum

    Public Enum MsoDocProperties
        msoPropertyTypeString = 4
    End Enum

    ''' <summary>
    ''' A document's custom properties. The parameter names of Item and Add are those of the real
    ''' collection, so late-bound calls with named arguments reach them.
    ''' </summary>
    Public Class DocumentProperties
        Private ReadOnly moItems As New List(Of DocumentProperty)

        ''' <summary>The property with this name (case ignored); throws when there is none.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                For Each oProp As DocumentProperty In moItems
                    If String.Equals(oProp.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return oProp
                Next
                Throw New ArgumentException("There is no document property " & CStr(Index) & ".")
            End Get
        End Property

        ''' <summary>Adds a property; throws when one of this name exists.</summary>
        Public Function Add(ByVal Name As String, ByVal LinkToContent As Boolean, Optional ByVal [Type] As Object = Nothing,
                            Optional ByVal Value As Object = Nothing) As DocumentProperty
            If String.IsNullOrEmpty(Name) Then Throw New ArgumentException("A property name is required.")
            If moItems.Exists(Function(oProp) String.Equals(oProp.Name, Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("The document property " & Name & " already exists.")
            End If
            Dim oNew As New DocumentProperty(Name)
            If [Type] IsNot Nothing Then oNew.Type = CType([Type], MsoDocProperties) Else oNew.Type = MsoDocProperties.msoPropertyTypeString
            oNew.Value = Value
            moItems.Add(oNew)
            Return oNew
        End Function
    End Class

    Public Class DocumentProperty
        Friend Sub New(ByVal sName As String)
            Name = sName
        End Sub

        Public ReadOnly Property Name As String
        Public Property Type As MsoDocProperties
        Public Property Value As Object
    End Class

    ''' <summary>A file opened by one of the stand-in programs.</summary>
    Friend Class OpenFile
        Private ReadOnly moBytes() As Byte

        Friend ReadOnly Properties As New DocumentProperties

        Friend Sub New(ByVal sPath As String)
            moBytes = File.ReadAllBytes(CStr(sPath))
        End Sub

        Friend Sub SaveAs(ByVal sPath As String)
            File.WriteAllBytes(sPath, moBytes)
        End Sub
    End Class

End Namespace
