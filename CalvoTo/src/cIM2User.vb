' Builds a user record from a JSON object already parsed into a dictionary, copying the email,
' full_name and user_id values as strings.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic

#Region "Support"
Public Class cIM2User

    Public Property email As String
    Public Property full_name As String
    Public Property user_id As String

    ''' <summary>
    ''' Missing keys leave a property Nothing, and a key present with a Nothing value throws on
    ''' ToString. The "user" key and unknown keys are left unread.
    ''' </summary>
    Friend Shared Function DeserialiseFromJSON(ByVal oJSON As Dictionary(Of String, Object)) As cIM2User

        Dim oResult As New cIM2User
        For Each kvp As KeyValuePair(Of String, Object) In oJSON
            Select Case kvp.Key
                Case "email"
                    oResult.email = kvp.Value.ToString
                Case "full_name"
                    oResult.full_name = kvp.Value.ToString
                Case "user_id"
                    oResult.user_id = kvp.Value.ToString
                Case "user"
            End Select
        Next

        Return oResult

    End Function

End Class
#End Region
