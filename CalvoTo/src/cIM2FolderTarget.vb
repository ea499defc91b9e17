' Data holder for a folder's target reference, filled when a folder is deserialized from JSON.
Option Explicit On
Option Strict On

Imports System
Imports System.Web.Script.Serialization

#Region "Support"
Public Class cIM2FolderTarget

    Public Property database As String
    Public Property folder_type As String
    Public Property id As String
    Public Property subtype As String
    Public Property wstype As String

End Class
#End Region
