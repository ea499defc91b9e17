' Reads and writes INI file values through the Windows profile-string functions, and handles
' disposal and parameter formatting for the class. For the exe and console locations, a bare file
' name is resolved against the folder of the path stored in msEvlavelSAMIni or msEvlavelConsole,
' so one of those fields must be set before these calls. Dispose releases the shared moTable and
' moConn fields. ListParameters turns an OleDb parameter array into readable text.
Imports System.IO
Imports System.Windows
Imports System.Data
Imports System.Data.OleDb
Imports System.Linq

Partial Public Class KHData
    Implements IDisposable

    'Note:  Do not change "Class" to "NotInheritable Class" because
    '  a developer might want to Inherit in order to override.
    Public Enum INIFileLocations
      ExePath
      ConsolePath
      AbsolutePath
    End Enum

    Private Enum KHErrorCodes
      NoSamOnExePath = 1
      NoSamOnConsoleExePath
      NoConsole
      NoConnectionInfo
      UnableToBuildConnectionString
      ConnectionFailure
      DataError
      CommandFailure
    End Enum

    Public Enum SetIniErrors
      Success
      SAMIniNotSet
      CannotDetermineIniFileOnSAMPath
      ConsoleIniNotSet
      CannotDetermineIniFileOnConsolePath
      IniFileDoesNotExist
      CannotDetermineIniFileExistence
      WriteFailureFalse
      WriteFailureCatch
    End Enum


#Region " INI File manipulation functions "
    ''' <summary>
    ''' Returns "" when the needed stored path is empty, the file is missing or the existence check
    ''' throws. The buffer holds 256 characters, so the profile API cuts off longer values.
    ''' AbsolutePath uses IniFile exactly as passed.
    ''' </summary>
    Public Function GetINIValue(ByVal Where As INIFileLocations, ByVal IniFile As String, ByVal sSection As String, ByVal sValue As String) As String
      'Return section/string from an INI file.
      Dim sBuffer, sDefault As String, nLength As Integer
      Dim nSize As Integer

      Select Case Where
        Case INIFileLocations.ConsolePath
          If String.IsNullOrEmpty(msEvlavelConsole) Then
            Return ""
          Else
            ' The extension is added only if ".ini" appears nowhere in the name, so "my.ini.bak"
            ' is left unchanged.
            If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
              IniFile = IniFile & ".ini"
            End If
            ' This keeps the stored path up to and including its last backslash. For example,
            ' "C:\App\console.exe" with "opts" gives "C:\App\opts.ini". With no backslash,
            ' LastIndexOf gives -1, so no folder is added.
            IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\")+1) & IniFile
          End If
        Case INIFileLocations.ExePath
          If String.IsNullOrEmpty(msEvlavelSAMIni) Then
            Return ""
          Else
            Try
              If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                IniFile = IniFile & ".ini"
              End If
              IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\")+1) & IniFile
            Catch
            End Try
          End If
      End Select

      Try
        If Not IO.File.Exists(IniFile) Then
          Return ""
        End If
      Catch
        Return ""
      End Try

      sBuffer = Space(256)
      nSize = 256
      sDefault = ""
      nLength = GetPrivateProfileString(sSection, sValue, sDefault, sBuffer, nSize, IniFile)
      ' nLength is the count of characters the API copied, so Left drops the padding spaces. A
      ' missing key yields the empty default with length 0.
      sBuffer = Left(sBuffer, nLength)

      If String.IsNullOrEmpty(sBuffer) Then sBuffer = ""

      Return sBuffer
    End Function
    ''' <summary>
    ''' Uses the same path resolution as GetINIValue, but reports each failure point as a distinct
    ''' SetIniErrors value instead of an empty result.
    ''' </summary>
    Public Function SetINIValue(ByVal Where As INIFileLocations, ByVal IniFile As String, ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As SetIniErrors
      'Update/insert section/string in an INI file.

      Select Case Where
        Case INIFileLocations.ExePath
          If String.IsNullOrEmpty(msEvlavelSAMIni) Then
            Return SetIniErrors.SAMIniNotSet
          Else
            Try
              If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                IniFile = IniFile & ".ini"
              End If
              IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\")+1) & IniFile
            Catch
              Return SetIniErrors.CannotDetermineIniFileOnSAMPath
            End Try
          End If
        Case INIFileLocations.ConsolePath
          If String.IsNullOrEmpty(msEvlavelConsole) Then
            Return SetIniErrors.ConsoleIniNotSet
          Else
            Try
              If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                IniFile = IniFile & ".ini"
              End If
              IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\")+1) & IniFile
            Catch
              Return SetIniErrors.CannotDetermineIniFileOnConsolePath
            End Try
          End If
      End Select

      Try
        If Not IO.File.Exists(IniFile) Then
          ' An empty file is created first so the write below always targets an existing file.
          IO.File.WriteAllText(IniFile, "")
        End If
      Catch
        Return SetIniErrors.CannotDetermineIniFileExistence
      End Try

      Try
        ' This second check reports IniFileDoesNotExist when the file creation above did not throw
        ' but the file still cannot be seen.
        If Not IO.File.Exists(IniFile) Then
          Return SetIniErrors.IniFileDoesNotExist
        End If
      Catch
        Return SetIniErrors.CannotDetermineIniFileExistence
      End Try

      Try
        ' The profile API adds the section or key if it is missing and replaces an existing value.
        ' A False result maps to WriteFailureFalse.
        If WritePrivateProfileString(sSection, sValue, sContent, IniFile) Then
          Return SetIniErrors.Success
        Else
          Return SetIniErrors.WriteFailureFalse
        End If
      Catch
        Return SetIniErrors.WriteFailureCatch
      End Try

    End Function
#End Region

#Region " IDisposable "
    '  Used to Dispose of and remove any members from the instance
    '  that we do NOT want to persist

    ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      ' The disposedValue guard makes repeat calls do nothing.
      If Not Me.disposedValue Then
        If disposing Then
          If moTable IsNot Nothing Then
            ' Each release step has its own Try, so a failure on the table does not stop the
            ' connection from being closed and disposed.
            Try
              moTable.Dispose()
            Catch ex As Exception
            End Try
            moTable = Nothing
          End If
          If moConn IsNot Nothing Then
            Try
              moConn.Close()
            Catch ex As Exception
            End Try
            Try
              moConn.Dispose()
            Catch ex As Exception
            End Try
            moConn = Nothing
          End If
        End If

      End If
      ' The flag is set even when disposing is False, so managed cleanup is not retried later.
      Me.disposedValue = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Parameters"

    ''' <summary>
    ''' Builds a comma-separated list such as "5, null, abc" for values 5, DBNull and "abc". A
    ''' Nothing array or an empty array gives String.Empty. The result is always a String, although
    ''' the return type is Object.
    ''' </summary>
    Private Function ListParameters(ByVal parameters As OleDbParameter()) As Object
      Try
        If parameters Is Nothing Then Return String.Empty
      Catch
        Return String.Empty
      End Try
      Dim s As String
      Try
        If parameters.Count = 0 Then Return String.Empty
      Catch ex As Exception
        Return String.Empty
      End Try
      s = String.Empty

      Try
        For Each p As OleDbParameter In parameters
          If Not String.IsNullOrEmpty(s) Then s &= ", "
          Try
            ' A Nothing parameter, a Nothing value and DBNull all print as "null". "unknown"
            ' replaces a value whose ToString throws.
            If p Is Nothing Then s &= "null" : Continue For
            Try
              If p.Value Is Nothing Then s &= "null" : Exit Try
              If IsDBNull(p.Value) Then s &= "null" : Exit Try
              s &= p.Value.ToString
            Catch
              s &= "unknown"
            End Try
          Catch ex As Exception
            s &= "unknown"
          End Try
        Next
      Catch
        ' If enumeration itself fails, the text gathered so far is kept and "etc" is appended.
        s &= "etc"
      End Try
      Return s
    End Function

#End Region

  End Class
