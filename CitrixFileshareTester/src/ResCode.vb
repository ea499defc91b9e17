' Loads a named SQL template from the executing assembly's "<assembly name>.SQL" resources and
' fills its numbered placeholders with quote-escaped values, returning an empty string when the
' name lookup, resource manager creation or string lookup fails.
Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.Resources

Public Class ResCode
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        If (String.IsNullOrEmpty(sIdentifier)) Then Return ""

        Dim sResourceName As String = ""
        Try
            sResourceName = Assembly.GetExecutingAssembly().GetName().ToString()
            ' Keeps the text before the first comma of the full assembly name.
            sResourceName = sResourceName.Substring(0, sResourceName.IndexOf(","))
        Catch e As Exception
        End Try

        If (String.IsNullOrEmpty(sResourceName)) Then Return ""

        Dim resMan As ResourceManager
        Try
            resMan = New ResourceManager(sResourceName + ".SQL", Assembly.GetExecutingAssembly())
        Catch e As Exception
            Return ""
        End Try

        Dim sSQL As String
        Try
            sSQL = resMan.GetString(sIdentifier)
        Catch e As Exception
            Return ""
        End Try

        Dim nValueCount As Integer = sValues.Length
        For i = nValueCount To 1 Step -1
            Dim sParamValue As String = sValues(i - 1)
            If (String.IsNullOrEmpty(sParamValue)) Then sParamValue = ""
            ' Doubling single quotes lets the value sit inside a quoted SQL string literal.
            sParamValue = sParamValue.Replace("'", "''")

            ' Two-digit placeholder names: i=3 gives "03", i=12 gives "12", so the second value
            ' replaces every "%02".
            Dim sParamName As String = Right("00" + i.ToString(), 2)

            sSQL = sSQL.Replace("%" + sParamName, sParamValue)
        Next i

        Return sSQL
    End Function
End Class
