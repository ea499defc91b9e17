' Plain data holders with no behaviour and lower-case, underscore-style property names: a document
' profile with file name, size, type, descriptive metadata and status flags, and a trustee entry
' with name, id and access.
Option Explicit On
Option Strict On

Imports System
Imports System.Web.Script.Serialization

Friend Class cIM2DocumentUploadDocProfile
    Public Property name As String = String.Empty
    Public Property size As Integer = 0
    Public Property type As String = String.Empty

    Public Property docclass As String = String.Empty
    Public Property author As String = String.Empty
    Public Property database As String = String.Empty

    Public Property docoperator As String = String.Empty
    Public Property edit_date As DateTime = DateTime.MinValue
    Public Property create_date As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Security starts as "public" unless set, and both dates start at DateTime.MinValue, so an
    ''' unset date is that value rather than Nothing.
    ''' </summary>
    Public Property default_security As String = "public"
    Public Property last_user As String = String.Empty
    Public Property in_use As Boolean = False
    Public Property is_checked_out As Boolean = False
    Public Property extension As String = String.Empty
    Public Property has_attachment As Boolean = False
    Public Property is_hipaa As Boolean = False


End Class
Friend Class cIM2DocumentUploadTrustee
    Public Property name As String = String.Empty
    Public Property id As String = String.Empty
    Public Property access As String = String.Empty
End Class
