' Holds a database entry with an id and a type, a case-insensitive text filter over those two
' fields, and four comparers that sort entries by id or type in either direction. The filter text
' lives in the shared SearchValue, so setting it once affects every later Search call on any
' entry, which suits use as a predicate over a list. Each comparer lowercases its field and treats
' Nothing or empty as an empty string before comparing with the string operators.
Imports System.Windows

Public Class cIM2Database

    Public Property id As String
    Public Property type As String

    Public Shared SearchValue As String
    ''' <summary>
    ''' Returns True when SearchValue is empty, or when it appears anywhere in type or id regardless
    ''' of case. For example, SearchValue "dev" matches an id of "MyDEVdb". An entry whose fields
    ''' are both empty matches only an empty SearchValue.
    ''' </summary>
    Public Shared Function Search(oDatabase As cIM2Database) As Boolean
        If String.IsNullOrEmpty(SearchValue) Then
            Return True
        End If
        With oDatabase
            If String.IsNullOrEmpty(.type) = False Then
                If .type.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
            If String.IsNullOrEmpty(.id) = False Then
                If .id.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If
        End With
        Return False
    End Function


End Class

Friend Class cIM2DatabaseCompareidasc
    Implements IComparer(Of cIM2Database)
    Public Function Compare(x As cIM2Database, y As cIM2Database) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Database).Compare
        Dim sX As String
        If String.IsNullOrEmpty(x.id) Then
            sX = String.Empty
        Else
            sX = x.id.ToLower
        End If

        Dim sY As String
        If String.IsNullOrEmpty(y.id) Then
            sY = String.Empty
        Else
            sY = y.Id.ToLower()
        End If

        ' Empty ids compare as "", so in ascending order they come before any non-empty id. "Beta"
        ' and "alpha" become "beta" and "alpha", which puts alpha first.
        If sX < sY Then
            Return -1
        ElseIf sX > sY Then
            Return 1
        Else
            Return 0
        End If

    End Function
End Class

Friend Class cIM2DatabaseCompareiddesc
    Implements IComparer(Of cIM2Database)
    Public Function Compare(x As cIM2Database, y As cIM2Database) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Database).Compare
        Dim sX As String
        If String.IsNullOrEmpty(x.id) Then
            sX = String.Empty
        Else
            sX = x.id.ToLower
        End If

        Dim sY As String
        If String.IsNullOrEmpty(y.id) Then
            sY = String.Empty
        Else
            sY = y.Id.ToLower()
        End If

        ' Uses the same keys as the ascending comparer with the results swapped, so entries with
        ' empty ids come last.
        If sX < sY Then
            Return 1
        ElseIf sX > sY Then
            Return -1
        Else
            Return 0
        End If

    End Function
End Class

Friend Class cIM2DatabaseComparetypeasc
    Implements IComparer(Of cIM2Database)
    Public Function Compare(x As cIM2Database, y As cIM2Database) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Database).Compare
        Dim sX As String
        If String.IsNullOrEmpty(x.type) Then
            sX = String.Empty
        Else
            sX = x.type.ToLower()
        End If

        Dim sY As String
        If String.IsNullOrEmpty(y.type) Then
            sY = String.Empty
        Else
            sY = y.type.ToLower()
        End If

        ' Ordering by type follows the same rules as the id comparers: the values are lowercased,
        ' and an empty type sorts first in ascending order.
        If sX < sY Then
            Return -1
        ElseIf sX > sY Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class


Friend Class cIM2DatabaseComparetypedesc
    Implements IComparer(Of cIM2Database)
    Public Function Compare(x As cIM2Database, y As cIM2Database) As Integer Implements System.Collections.Generic.IComparer(Of cIM2Database).Compare
        Dim sX As String
        If String.IsNullOrEmpty(x.type) Then
            sX = String.Empty
        Else
            sX = x.type.ToLower
        End If

        Dim sY As String
        If String.IsNullOrEmpty(y.type) Then
            sY = String.Empty
        Else
            sY = y.type.ToLower()
        End If

        ' Reverses the ascending type order, so entries with an empty type sort last and "beta"
        ' comes before "alpha".
        If sX < sY Then
            Return 1
        ElseIf sX > sY Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
