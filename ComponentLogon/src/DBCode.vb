' Keeps one shared KHData instance and runs stored-procedure queries through it. OpenDBConnection
' creates the instance on first use, gives it the application name, and reports whether its
' connection is open. FillDataSetStayConnected opens and then fills a DataSet without closing.
' CloseDBConnection disposes and clears the instance, so only an open after a close can apply a
' different application name.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports GalvoNix

Friend Class DBCode
    Friend Shared mnLastErrorCode As Integer
    Friend Shared msLastError As String
    Friend Shared moKHD As KHData = Nothing
    Friend Shared Function OpenDBConnection(ByVal sApplicationName As String) As Boolean

        If moKHD Is Nothing Then
            moKHD = New KHData()
            moKHD.ApplicationName(sApplicationName)
        End If
        Dim cn As OleDbConnection
        Try
            cn = moKHD.EvlavelConnection()
        Catch ex As Exception
            Return False
        End Try
        If cn Is Nothing Then
            Return False
        End If

        If cn.State <> ConnectionState.Open Then
            Return False
        End If
        Return True
    End Function
    Friend Shared Function CloseDBConnection() As Boolean
        Try

            If moKHD Is Nothing Then
                Return True
            End If

            moKHD.CloseConnection()

            moKHD.Dispose()
            moKHD = Nothing

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Overloads Shared Function FillDataSetStayConnected(ByVal sSQLID As String, ByVal sApplicationName As String, ByVal ParamArray sValues As String()) As DataSet
        Try
            If OpenDBConnection(sApplicationName) Then
                Dim oParams As OleDbParameter() = Nothing
                Dim cnt As Integer = sValues.Length
                If cnt > 0 Then
                    ' Each value becomes an unnamed parameter, so values bind by position in the
                    ' order given; with no values, oParams stays Nothing and the parameterless
                    ' overload runs.
                    ReDim oParams(cnt - 1)
                    For nCtr As Integer = 0 To cnt - 1
                        oParams(nCtr) = New OleDbParameter
                        oParams(nCtr).ParameterName = ""
                        oParams(nCtr).Value = sValues(nCtr)
                    Next
                End If
                Dim oDS As DataSet
                If cnt = 0 Then
                    oDS = moKHD.FillDataSet(sSQLID, True)
                Else

                    oDS = moKHD.FillDataSet(sSQLID, oParams, True)
                End If
                Return oDS
            Else
                ' A failed open returns Nothing without setting mnLastErrorCode or msLastError, so
                ' those fields may still hold an earlier error.
                Return Nothing
            End If
        Catch ex As Exception
            mnLastErrorCode = ex.HResult
            msLastError = ex.Message
            Return Nothing
        Finally

        End Try
    End Function
End Class
