' Fetches the list of databases from the REST service and keeps an error state beside it.
' GetDatabases reads the base URL and token from cIM2Login.CurrentAuthentication and sends an
' authenticated GET. It returns either the JSON reply deserialized into a new instance, or an
' instance whose data is an empty list and whose error flag is set through SetErrorText. Callers
' read data and then check GetErrorText, which returns an empty string when no error was recorded.
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.IO
Public Class cIM2Databases

    Property data As List(Of cIM2Database)

    ''' <summary>
    ''' Only SetErrorText sets this, so GetErrorText returns String.Empty until it is called.
    ''' </summary>
    Private mbError As Boolean = False
    Private msErrorText As String

    Public Function GetErrorText() As String
        If mbError Then
            If String.IsNullOrEmpty(msErrorText) Then
                Return "unknown error"
            Else
                Return msErrorText
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' A null or empty message still sets the error flag and is stored as "unknown error", so an
    ''' error is never reported as blank.
    ''' </summary>
    Friend Sub SetErrorText(sValue As String)
        mbError = True
        If String.IsNullOrEmpty(sValue) Then
            msErrorText = "unknown error"
        Else
            msErrorText = sValue
        End If
    End Sub


    ''' <summary>
    ''' Exceptions raised before GetResponse, such as a bad URL in WebRequest.Create, have no Catch
    ''' here, so they reach the caller after the Finally block runs.
    ''' </summary>
    Public Shared Function GetDatabases() As cIM2Databases

        Dim oRequest As HttpWebRequest
        Dim oResponse As HttpWebResponse = Nothing
        Dim oReader As StreamReader

        GetDatabases = Nothing
        Try
            oRequest = WebRequest.Create(cIM2Login.CurrentAuthentication.BaseURL + "/databases")

            oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            oRequest.Method = "GET"

            ' GetResponse raises WebException for network failures and non-success HTTP statuses.
            ' Those become an empty result that carries the message, so callers need no Try of
            ' their own.
            Try
                oResponse = oRequest.GetResponse
            Catch ex As Exception
                GetDatabases = New cIM2Databases
                GetDatabases.data = New List(Of cIM2Database)
                GetDatabases.SetErrorText("Error performing request: " & ex.Message)
                Exit Function
            End Try

            If Not oResponse Is Nothing Then
                oReader = New StreamReader(oResponse.GetResponseStream())
                Dim responseFromServer As String = oReader.ReadToEnd()
                oReader.Dispose()
                Dim js As New JavaScriptSerializer
                ' JavaScriptSerializer maps the JSON "data" array onto the data property by name
                ' and leaves members absent from the JSON unset.
                GetDatabases = js.Deserialize(Of cIM2Databases)(responseFromServer)
            End If
        Finally
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close
                Catch
                End Try
                Try
                    If Not oResponse.GetResponseStream Is Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch ex As Exception
                End Try
                Try
                    Try
                        oResponse.Dispose
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try
                oResponse = Nothing
            End If
        End Try
    End Function

End Class
