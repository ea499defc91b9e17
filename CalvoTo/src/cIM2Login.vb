' Logs in to the REST service and keeps the resulting session in shared, process-wide state. Login
' stores server, user and password in shared fields, sends the credentials as JSON by PUT to the
' network-login endpoint, and on success keeps the deserialized cIM2Authentication.
' CurrentAuthentication hands out that session while its logoff time lies ahead, and otherwise
' logs in again with the stored credentials, so callers such as the folder fetchers only read it.
' Login must have run once before CurrentAuthentication can return anything.
Option Explicit On
Option Strict Off

Imports System
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Net

Imports Microsoft.VisualBasic

#Region "Support"
Public Class cIM2Login

    ''' <summary>
    ''' Shared across all instances and overwritten by each Login call; the password is kept so an
    ''' expired session can be renewed.
    ''' </summary>
    Private Shared moCurrentAuthentication As cIM2Authentication
    Private Shared msCurrentServer As String
    Private Shared msCurrentUser As String
    Private Shared msCurrentPassword As String
    Private msErrorText As String

    ''' <summary>
    ''' Returns Nothing when Login has never run or renewal fails. Exceptions during renewal are
    ''' swallowed, so the second expiry check alone decides the result.
    ''' </summary>
    Public Shared ReadOnly Property CurrentAuthentication As cIM2Authentication
        Get
            If moCurrentAuthentication IsNot Nothing Then
                If moCurrentAuthentication.GetLogoffTime > Date.Now Then Return moCurrentAuthentication
            End If
            Try
                If msCurrentServer Is Nothing Then Return Nothing
                Dim oLogin As New cIM2Login
                oLogin.user_id = msCurrentUser
                oLogin.password = msCurrentPassword
                oLogin.Login(msCurrentServer)
                moCurrentAuthentication.SetServer(msCurrentServer)
            Catch ex As Exception
            End Try
            If moCurrentAuthentication IsNot Nothing Then
                If moCurrentAuthentication.GetLogoffTime > Date.Now Then Return moCurrentAuthentication
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' These form the login request body: JavaScriptSerializer writes the public instance
    ''' properties, giving {"user_id":…,"password":…}.
    ''' </summary>
    Public Property user_id As String
    Public Property password As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Also returns "unknown error" after a successful login, because msErrorText is only set on
    ''' failure.
    ''' </summary>
    Public Function GetErrorText() As String
        If String.IsNullOrEmpty(msErrorText) Then
            Return "unknown error"
        Else
            Return msErrorText
        End If
    End Function

    Public Sub Login(ByVal sServer As String)
        Dim oAuthentication As cIM2Authentication = Nothing
        Dim oLogin As cIM2Login
        Dim oHTTPWebResponse As HttpWebResponse = Nothing
        Dim oRequest As HttpWebRequest

        ' Stored before the request, so even a failed attempt changes the credentials that
        ' CurrentAuthentication retries with.
        msCurrentServer = sServer
        msCurrentUser = user_id
        msCurrentPassword = password

        ' Sets the protocol list process-wide on ServicePointManager, which affects every later
        ' HttpWebRequest, not just this one.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        Try
            oRequest = DirectCast(HttpWebRequest.Create(sServer & "/api/v1/session/network-login"), HttpWebRequest)
            oRequest.Method = "PUT"

            Dim oJSONSerializer As New JavaScriptSerializer
            Dim sPostData As String
            oLogin = New cIM2Login
            oLogin.user_id = user_id
            oLogin.password = password
            sPostData = oJSONSerializer.Serialize(oLogin)
            ' ContentLength uses the UTF-8 byte count rather than the character count, so
            ' non-ASCII credentials are sized correctly.
            Dim postBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sPostData)
            oRequest.ContentLength = postBytes.Length
            oRequest.ContentType = "application/json"
            Dim requestStream As System.IO.Stream = oRequest.GetRequestStream()
            requestStream.Write(postBytes, 0, postBytes.Length)
            requestStream.Close()

            Try
                oHTTPWebResponse = DirectCast(oRequest.GetResponse, HttpWebResponse)
            Catch ex As Exception
                ' A request failure only records the message; on this path moCurrentAuthentication
                ' keeps its previous value, unlike the outer Catch, which clears it.
                msErrorText = "Error performing request: " & ex.Message
            End Try

            If oHTTPWebResponse IsNot Nothing Then
                Dim oStreamReader = New StreamReader(oHTTPWebResponse.GetResponseStream())
                Dim sJSON = oStreamReader.ReadToEnd()
                oStreamReader.Dispose()

                ' The response key contains hyphens and cannot match a property name, so it is
                ' renamed to the XAuthToken property before deserializing.
                sJSON = sJSON.Replace("X-Auth-Token", "XAuthToken")
                oAuthentication = oJSONSerializer.Deserialize(Of cIM2Authentication)(sJSON)
            End If

        Catch ex As Exception
            moCurrentAuthentication = Nothing
            msErrorText = ex.Message
        Finally
            If oHTTPWebResponse IsNot Nothing Then
                Try
                    oHTTPWebResponse.Close()
                Catch
                End Try
                Try
                    If oHTTPWebResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oHTTPWebResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oHTTPWebResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch ex As Exception
                End Try
                Try
                    With oHTTPWebResponse
                        Try
                            .Dispose()
                        Catch ex As Exception
                        End Try
                    End With
                Catch ex As Exception
                End Try
                oHTTPWebResponse = Nothing
            End If
        End Try

        ' The session is published only if SetServer succeeds; if SetServer throws, the shared
        ' session is cleared and the message kept.
        If oAuthentication IsNot Nothing Then
            moCurrentAuthentication = oAuthentication
            Try
                moCurrentAuthentication.SetServer(msCurrentServer)
            Catch ex As Exception
                moCurrentAuthentication = Nothing
                msErrorText = ex.Message
            End Try
        End If

    End Sub

End Class
#End Region
