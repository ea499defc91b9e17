Imports System.Web.Script.Serialization
Imports System.Web

''' <summary>
''' class to represent the authentication for a user
''' obtained from either /api/v1/me or sometimes from the login response itself depending on which version of iManage Work
''' is used.
''' </summary>
Public Class cIM2Authentication

    ''' <summary>
    ''' the token for the login session
    ''' it will be included as part of most other subsequent requests
    ''' </summary>
    ''' <returns></returns>
    Public Property XAuthToken As String

    ''' <summary>
    ''' how many seconds until this login session expires
    ''' </summary>
    ''' <returns></returns>
    Public Property max_age As Integer

    Public Property persona As String

    ''' <summary>
    ''' user information for the currently logged in user
    ''' </summary>
    ''' <returns></returns>
    Public Property user As cIM2User

    ''' <summary>
    ''' Set when the object is created, from the local clock, so the expiry times below are measured
    ''' from the moment the login response was processed.
    ''' </summary>
    Private mdLoggedInAt As Date = Date.Now

    Private msServerURL As String

    Friend Sub SetServer(sServerURL As String)
        msServerURL = sServerURL
    End Sub

    ''' <summary>
    ''' the server this login session belongs to
    ''' </summary>
    ''' <returns></returns>
    Public Function Server() As String
        ' Never returns Nothing, so callers can concatenate without checking.
        If String.IsNullOrEmpty(msServerURL) Then Return String.Empty
        Return msServerURL
    End Function

    ''' <summary>
    ''' the base URL of the REST API on the server
    ''' </summary>
    ''' <returns></returns>
    Public Function BaseURL() As String
        If String.IsNullOrEmpty(msServerURL) Then Return String.Empty
        ' Appends "/api/v1" directly, so a server URL ending in "/" produces a double slash.
        Return msServerURL & "/api/v1"
    End Function

    ''' <summary>
    ''' Unknown keys are ignored. Missing keys keep their defaults, so without max_age the session
    ''' counts as expiring at creation.
    ''' </summary>
    Friend Shared Function DeserialiseFromJSON(oJSON As Dictionary(Of String, Object)) As cIM2Authentication
        Dim oResult As New cIM2Authentication
        For Each oItem As KeyValuePair(Of String, Object) In oJSON
            Select Case oItem.Key
                Case "X-Auth-Token"
                    oResult.XAuthToken = oItem.Value.ToString
                Case "max_age"
                    oResult.max_age = CInt(oItem.Value)
                Case "persona"
                    oResult.persona = oItem.Value.ToString
                Case "user"
                    oResult.user = cIM2User.DeserialiseFromJSON(CType(oItem.Value, Dictionary(Of String, Object)))
            End Select
        Next
        Return oResult
    End Function

    ''' <summary>
    ''' work out when this login session is going to expire
    ''' </summary>
    ''' <returns></returns>
    Public Function GetLogoffTime() As Date
        ' For example, max_age 3600 and creation at 09:00:00 give 10:00:00.
        Return DateAdd(DateInterval.Second, max_age, mdLoggedInAt)
    End Function

    ''' <summary>
    ''' how much longer until this login session expires
    ''' </summary>
    ''' <returns></returns>
    Public Function GetTimeLeft() As String
        Dim dTime As Date
        Dim dLogoff As Date = DateAdd(DateInterval.Second, max_age, mdLoggedInAt)
        Dim dNow As Date = Date.Now
        If dNow >= dLogoff Then Return "logged off"
        ' Whole hours are counted past 24, so no days are lost. For example, 5400 seconds shows
        ' "01:30:00" and 90000 seconds shows "25:00:00".
        Dim nSeconds As Integer = CInt(DateDiff(DateInterval.Second, dNow, dLogoff))
        dTime = DateAdd(DateInterval.Second, nSeconds, Date.MinValue)
        Return (nSeconds \ 3600).ToString("00") & dTime.ToString(":mm:ss")
    End Function


End Class

''' <summary>
''' gives access to the current authentication
''' </summary>
Public Class cIM2LateAccess
    ''' <summary>
    ''' get the current authentication
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property CurrentAuthentication() As cIM2Authentication
        Get
            ' Every instance returns the same shared session, so it always reflects the latest
            ' login.
            Return cIM2Login.CurrentAuthentication
        End Get
    End Property

End Class
