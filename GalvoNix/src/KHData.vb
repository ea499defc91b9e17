#Region " Imports "

Imports System.IO
Imports System.Data.OleDb

#End Region

Partial Public Class KHData
    Implements IDisposable

#Region "  Properties "

    'Environment variable
    Private msEvlavelConsole As String

    'Calculated from environmental variables
    '------------------------------------------------------------------------------------
    Private msExePath As String
    Private msEvlavelSAMIni As String

    'From evlavel console
    '------------------------------------------------------------------------------------
    Private msEvlavelServer As String
    Private msEvlavelDatabase As String
    Private msEvlavelPort As String
    Private msDocumentNamingMethod As String

    Private msApplicationName As String
    Private msActiveLogon As String
    Private msIsolationLevel As String

    Private msCurrentHandlerCode As String


    ' Indicates that this Routing is being performed by either an SSO or Windows authenticated user
    Private mbWindowsLogon As Boolean

    'From logged in users details
    '------------------------------------------------------------------------------------

    'From Azure Connection
    '------------------------------------------------------------------------------------


    'Error details - these are reset at the start of the individual function/sub
    '------------------------------------------------------------------------------------
    Private msError As String
    Private mnErrorCode As Integer

    Private moConn As OleDbConnection
    Private moTable As DataTable
    Private moRow As DataRow
    Private mnTableRowIndex As Integer

    ' Intended to replace msError and mnErrorCode at some later point.
    '     The primary reason for this is that some errors fired inside functions in
    '     this class are logged and never available to the calling function.

    Private strPageUrl As String
    Private strInnerException As String
    Private strStackTrace As String
    Private intUserId As Integer
    Private disposedValue As Boolean

    ''' <summary>
    ''' The ANSI entry point copies the value into the caller's preallocated String buffer. It
    ''' returns the number of characters copied, without the terminating null, and returns 0
    ''' when the key is missing and the default "" is used.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal sSection As String, ByVal sKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean

    ''' <summary>
    ''' Shared, so every KHData instance in the process uses one connection string and provider.
    ''' A call to ApplicationName on any instance changes the string for all of them.
    ''' </summary>
    Private Shared msConnectionString As String = Nothing
    Private Shared msProvider As String = Nothing

    ''' <summary>
    ''' Get the encrypted value of the user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Evlavel() As String
        Get
            Return Encryption.Encrypt(msEvlavelUser)
        End Get
    End Property

    ''' <summary>
    ''' Get the encrypted value of the password
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TDF() As String
        Get
            Return Encryption.Encrypt(msEvlavelPassword)
        End Get
    End Property

    ''' <summary>
    ''' Set/Get the active handler code. If we set the code, the CONTEXT_INFO is also set in database
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentHandlerCode() As String
        Set(ByVal value As String)
            Dim sStmt As String

            'Set 
            msCurrentHandlerCode = value

            'Set the context
            sStmt = ""
            If Not String.IsNullOrEmpty(value) Then
                ' CONTEXT_INFO holds at most 128 bytes, so the code is converted to
                ' BINARY(128) and is cut or zero-padded to that size. Single quotes are
                ' doubled so the value stays inside the SQL string literal.
                sStmt =
                    "DECLARE @HandlerBin BINARY(128)" & vbNewLine &
                    "SET @HandlerBin = CONVERT(BINARY(128), '" & value.Replace("'", "''") & "')" & vbNewLine &
                    "SET CONTEXT_INFO @HandlerBin"
            End If

            ' A null or empty code only clears the field. No statement is sent, so the
            ' session's CONTEXT_INFO keeps whatever was set before.
            If Not String.IsNullOrEmpty(sStmt) Then
                ExecuteStatement(sStmt, True)
            End If
        End Set
        Get
            ' Never returns Nothing, so callers can compare with "" directly.
            If String.IsNullOrEmpty(msCurrentHandlerCode) Then Return ""
            Return msCurrentHandlerCode
        End Get

    End Property

    ''' <summary>
    '''  Replaces Application Name Public Property  -- Refactored Method to allow variable to remain private.
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <remarks></remarks>
    Public Sub ApplicationName(ByVal sName As String)

        ' The new name is written only to the stored string, so it applies only to connections
        ' opened after this call.
        CloseConnection()

        ' Normalises Nothing to "" so the comparison and LastIndexOf below do not meet a null
        ' string.
        If String.IsNullOrEmpty(msConnectionString) Then msConnectionString = ""

        ' The base string is built only when none exists yet. Otherwise the existing string is
        ' edited in place, so repeated calls replace the name instead of adding more.
        If msConnectionString = "" Then
            GetEvlavelConnectionString()
        End If

        Dim nLastIndex As Integer
        Dim sConnectionString As String

        Try

            ' Keeps everything up to and including the semicolon before the last Application
            ' Name key, and drops that key and anything after it. For example,
            ' "Provider=P;Data Source=S;Application Name=Old;" becomes "Provider=P;Data
            ' Source=S;Application Name=New;".
            nLastIndex = msConnectionString.LastIndexOf(";Application Name=")

            ' A match at position 0 is treated the same as no match, and the whole string is
            ' kept before the new name is appended.
            If nLastIndex > 0 Then
                sConnectionString = msConnectionString.Substring(0, nLastIndex + 1)
            Else
                sConnectionString = msConnectionString
            End If

        Catch ex As Exception
            sConnectionString = msConnectionString
        End Try

        ' The name always ends with ";", so a later call finds it again with LastIndexOf.
        sConnectionString &= "Application Name=" & sName & ";"

        msConnectionString = sConnectionString

    End Sub

    ''' <summary>
    ''' Retrieve the last error code
    ''' </summary>
    ''' <returns>Last Error Code</returns>
    ''' <remarks></remarks>
    Public Function KHErrorCode() As Integer
        Return mnErrorCode
    End Function

    ' We're going to try to get away from the minimal successful attempt and
    ' try to be effective in what we report.  The calling programs can decide
    ' how much to use and how much they need
    Public Function KHError() As String

        If String.IsNullOrEmpty(msError) Then Return ""
        Return msError

    End Function


    Private Sub ClearKHError()

        ' Also starts a new exception list, so each cleared operation starts with none
        ' recorded.
        moExceptionList = New List(Of Exception)
        mnErrorCode = 0
        msError = ""

    End Sub


    ''' <summary>
    '''  Replaces and deals with ErrorCode and Error desc. Previously called, LogSQLException 
    ''' </summary>
    ''' <param name="nCode">Error Code</param>
    ''' <param name="sDesc">Error Desc</param>
    ''' <remarks>Only logs the message, not the exception itself. </remarks>
    Private Sub SetKHError(ByVal nCode As KHErrorCodes, ByVal sDesc As String)

        ' Fallback values first, so if an assignment below throws, the caller still sees -1
        ' and a message. A null description is stored as "".
        mnErrorCode = -1
        msError = "Cannot set error information"

        Try

            If String.IsNullOrEmpty(sDesc) Then
                msError = ""
            Else
                msError = sDesc
            End If

            ' Stores the enum's numeric value, and KHErrorCode returns that number.
            mnErrorCode = CType(nCode, Integer)

        Catch ex As Exception

        End Try


    End Sub


    '------------------------------------------------------------------------------
    Public Function ConnectionIsOpen() As Boolean

        If moConn Is Nothing Then Return False

        ' Any state other than Open, for example Closed or Broken, reports False.
        If moConn.State = ConnectionState.Open Then

            Return True

        Else

            Return False

        End If

    End Function


    Public Function EvlavelProvider() As String

        If String.IsNullOrEmpty(msProvider) Then Return ""

        Return msProvider

    End Function


    ''' <summary>
    ''' Get the Server of the evlavel console
    ''' </summary>
    Public Function EvlavelServer() As String

        ClearKHError()
        ' Every one of these getters clears the last error code and message as a side effect.
        ' Read KHError before calling them.
        If String.IsNullOrEmpty(msEvlavelServer) Then Return ""

        Return msEvlavelServer

    End Function


    ''' <summary>
    ''' Get the Database of the evlavel console
    ''' </summary>
    Public Function EvlavelDatabase() As String

        ClearKHError()
        If String.IsNullOrEmpty(msEvlavelDatabase) Then Return ""

        Return msEvlavelDatabase

    End Function


    ''' <summary>
    ''' Get the Port of the evlavel console
    ''' </summary>
    Public Function EvlavelPort() As String

        ClearKHError()
        If String.IsNullOrEmpty(msEvlavelPort) Then Return ""

        Return msEvlavelPort

    End Function


    ''' <summary>
    ''' Retrieve the naming method we are using (yield to the option-product)
    ''' </summary>
    ''' <returns>Naming Method</returns>
    Public Function DocumentNamingMethod() As String

        ClearKHError()
        If String.IsNullOrEmpty(msDocumentNamingMethod) Then Return ""

        Return msDocumentNamingMethod

    End Function


    ' Deal with 'intrinsic auth'
    Public Property ActiveLogon() As String
        Get
            Return msActiveLogon
        End Get
        Set(ByVal Value As String)
            msActiveLogon = Value
        End Set
    End Property


    ''' <summary>
    ''' Retrieve the user who is currently logged on
    ''' </summary>
    ''' <returns>Current Logon User</returns>
    Public Function CurrentLogon() As String

        Dim sData As String
        Dim nLen As Integer
        Dim nResult As Integer

        ' Reads only from a console path that is already known. Unlike EvlavelExePath, this
        ' does not search for the console file.
        If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
        If msEvlavelConsole = "" Then Return ""

        ' The buffer must exist before the call. With nSize 256, one slot is used by the
        ' terminator, so values longer than 255 characters come back truncated.
        sData = Space(256)
        nLen = 256

        nResult = GetPrivateProfileString("console", "CurrentLogon", "", sData, nLen, msEvlavelConsole)

        ' Trims the space padding down to the count that was actually copied.
        sData = Left(sData, nResult)

        If String.IsNullOrEmpty(sData) Then sData = ""
        Return sData

    End Function


    ''' <summary>
    ''' Returns the path we are working in
    ''' From the exe itself or the console
    ''' </summary>
    ''' <returns>Running Exe Path</returns>
    Public Function EvlavelExePath() As String

        ClearKHError()
        Dim sFolder As String
        Dim sExePath As String
        Dim nLen As Integer
        Dim nResult As Integer
        Dim sCheck As String

        'Defaults
        '-----------------------------------------------------------------------------------
        If String.IsNullOrEmpty(msExePath) Then
            sExePath = ""
        Else
            sExePath = msExePath
        End If

        ' The global var is set
        '-----------------------------------------------------------------------------------
        If sExePath <> "" Then Return sExePath
        ' The cached path is returned before any error is set. Otherwise the error is set
        ' ahead of each stage, so a failure leaves the code of the stage that failed, and
        ' success clears it. A path found here is not stored in msExePath, so it is searched
        ' for again on the next call.
        SetKHError(KHErrorCodes.NoSamOnExePath, "Failed to retrieve sam.ini from Exe Path")
        sExePath = ""

        'Try to get file from executable
        '-----------------------------------------------------------------------------------
        If sExePath = "" Then
            Try

                sFolder = System.Windows.Forms.Application.StartupPath
                If String.IsNullOrEmpty(sFolder) Then sFolder = ""

                If Not String.IsNullOrEmpty(sFolder) Then
                    'Does the file exist?
                    sCheck = sFolder
                    ' The backslash is added only when missing, so "C:\App" and "C:\App\" both
                    ' check "C:\App\sam.ini".
                    If Not Right(sCheck, 1) = "\" Then sCheck &= "\"
                    sCheck &= "sam.ini"
                    If System.IO.File.Exists(sCheck) Then
                        ' Returns the folder, not the ini file path.
                        sExePath = sFolder
                    End If
                End If

            Catch Ex As Exception
                ' Appends the exception to the stage message so both are kept.
                msError &= vbNewLine & Ex.ToString & " - " & Ex.Message
            End Try

        End If

        'Try to get file from console
        '-----------------------------------------------------------------------------------
        If sExePath = "" Then

            ' SetKHError replaces the message, including any exception text from the
            ' startup-path attempt.
            SetKHError(KHErrorCodes.NoSamOnConsoleExePath, "Failed to retrieve sam.ini from Console Exe Path")

            Try

                ' Caches the console path for later calls such as CurrentLogon.
                ' EvlavelConsole clears and sets its own error state while running, so a
                ' console that is found gets this stage's error back.
                If String.IsNullOrEmpty(msEvlavelConsole) Then msEvlavelConsole = EvlavelConsole()

                If Not String.IsNullOrEmpty(msEvlavelConsole) Then
                    SetKHError(KHErrorCodes.NoSamOnConsoleExePath, "Failed to retrieve sam.ini from Console Exe Path")
                    sFolder = Space(256)
                    nLen = 256
                    ' The [console] section's ExePath key must point at a folder that contains
                    ' sam.ini.
                    nResult = GetPrivateProfileString("console", "ExePath", "", sFolder, nLen, msEvlavelConsole)
                    sFolder = Left(sFolder, nResult)
                    If String.IsNullOrEmpty(sFolder) Then sFolder = ""

                    If Not String.IsNullOrEmpty(sFolder) Then
                        'Does the file exist?
                        sCheck = sFolder
                        If Not Right(sCheck, 1) = "\" Then sCheck &= "\"
                        sCheck &= "sam.ini"
                        If System.IO.File.Exists(sCheck) Then
                            sExePath = sFolder
                        End If
                    End If

                End If

            Catch Ex As Exception
                msError &= vbNewLine & Ex.ToString & " - " & Ex.Message
            End Try

        End If

        'Do we have our data?
        If sExePath <> "" Then ClearKHError()

        'Return
        Return sExePath

    End Function


    ''' <summary>
    ''' Get the path for where the console can be found
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EvlavelConsole() As String

        Dim sConsolePath As String

        Dim sLocalAppData As String
        Dim sUserProfile As String
        Dim sAppData As String
        Dim sWindows As String
        Dim sFound() As String
        Dim sFolder As String

        ' Search order: the cached path, then LocalAppData\VirtualStore\Windows, then
        ' UserProfile\Windows, then the Windows folder, then roaming AppData\Evlavel, then
        ' LocalAppData\Microsoft\Windows. The first hit wins. Any exception returns "" at
        ' once, and no later folder is tried.
        ClearKHError()

        'Check global
        '------------------------------------------------------------------------------------
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            sConsolePath = ""
        Else
            sConsolePath = msEvlavelConsole
        End If

        If sConsolePath <> "" Then

            Return sConsolePath

        End If

        'Stage 1 : Attempt to find console file.
        '------------------------------------------------------------------------------------
        '------------------------------------------------------------------------------------
        'get AppData locally per user
        'i.e. /user/AppData/local/VirtualStore/windows/...
        '------------------------------------------------------------------------------------
        SetKHError(KHErrorCodes.NoConsole, "Error locating Local App Data")
        Try
            sLocalAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
            msError &= vbNewLine & ex.ToString & " - " & ex.Message
            Return ""
        End Try
        sFolder = sLocalAppData
        ' When the base path is empty, sFolder stays "". Directory.Exists("") is False, so no
        ' relative subfolder under the current directory is scanned.
        If sFolder <> "" Then
            If Not Right(sFolder, 1) = "\" Then sFolder &= "\"
            sFolder &= "VirtualStore\Windows"
        Else
            'do not want to scan whole drive!
        End If
        SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data")
        Try
            If Directory.Exists(sFolder) Then
                sFound = Directory.GetFiles(sFolder, "console.ini", SearchOption.TopDirectoryOnly)
                ' An empty top-level result falls through to the recursive search. A non-empty
                ' one skips it.
                If sFound.Count = 0 Then
                    ' The recursive search runs only when the folder itself has no
                    ' console.ini. When several copies are found, the first one
                    ' Directory.GetFiles returns is used.
                    sFound = Directory.GetFiles(sFolder, "console.ini", SearchOption.AllDirectories)
                End If
                If sFound.Count > 0 Then sConsolePath = sFound(0)
            Else
            End If
        Catch ex As Exception
            msError &= vbNewLine & ex.ToString & " - " & ex.Message
            Return ""
        End Try

        'get User profile folder
        'i.e. /user
        '------------------------------------------------------------------------------------
        If sConsolePath = "" Then

            SetKHError(KHErrorCodes.NoConsole, "Error locating UserProfile folder")
            Try
                sUserProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            Catch ex As Exception
                msError &= vbNewLine & ex.ToString & " - " & ex.Message
                Return ""
            End Try
            sFolder = sUserProfile
            If sFolder <> "" Then
                If Not Right(sFolder, 1) = "\" Then sFolder &= "\"
                sFolder &= "Windows"
            Else
                'do not want to scan whole drive!
            End If
            SetKHError(KHErrorCodes.NoConsole, "Error searching UserProfile folder")
            Try
                If Directory.Exists(sFolder) Then
                    sFound = Directory.GetFiles(sFolder, "console.ini", SearchOption.TopDirectoryOnly)
                    If sFound.Count = 0 Then
                        sFound = Directory.GetFiles(sFolder, "console.ini", SearchOption.AllDirectories)
                    End If
                    ' Set only when a file was found, so the next stage's "" check still
                    ' works.
                    If sFound.Count > 0 Then sConsolePath = sFound(0)
                Else
                End If
            Catch ex As Exception
                msError &= vbNewLine & ex.ToString & " - " & ex.Message
                Return ""
            End Try
        End If

        'get Windows folder
        'i.e. /windows
        '------------------------------------------------------------------------------------
        If sConsolePath = "" Then

            SetKHError(KHErrorCodes.NoConsole, "Error locating Windows folder")
            Try
                sWindows = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            Catch ex As Exception
                msError &= vbNewLine & ex.ToString & " - " & ex.Message
                Return ""
            End Try
            ' The Windows folder is searched at the top level only, to avoid walking the whole
            ' system tree.
            sFolder = sWindows
            SetKHError(KHErrorCodes.NoConsole, "Error searching Windows folder")
            Try
                If Directory.Exists(sFolder) Then
                    sFound = Directory.GetFiles(sFolder, "console.ini", SearchOption.TopDirectoryOnly)
                    If sFound.Count > 0 Then sConsolePath = sFound(0)
                Else
                End If
            Catch ex As Exception
                msError &= vbNewLine & ex.ToString & " - " & ex.Message
                Return ""
            End Try

        End If


        ' Since we no longer store shared settings in AppData/Local/Evlavel, just use AppData/Roaming/Evlavel
        'get AppData roaming per user
        'i.e. /user/AppData/roaming/...
        '------------------------------------------------------------------------------------
        If sConsolePath = "" Then

            SetKHError(KHErrorCodes.NoConsole, "Error locating AppData roaming folder")
            Try
                sAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception
                msError &= vbNewLine & ex.ToString & " - " & ex.Message
                Return ""
            End Try
            sFolder = sAppData
            If sFolder <> "" Then
                If Not Right(sFolder, 1) = "\" Then sFolder &= "\"
                sFolder &= "Evlavel"
            Else
                'do not want to scan whole drive!
            End If
            SetKHError(KHErrorCodes.NoConsole, "Error searching AppData roaming folder")
            Try
                If Directory.Exists(sFolder) Then
                    sFound = Directory.GetFiles(sFolder, "console.ini", SearchOption.TopDirectoryOnly)
                    If sFound.Count > 0 Then sConsolePath = sFound(0)
                Else
                End If
            Catch ex As Exception
                msError &= vbNewLine & ex.ToString & " - " & ex.Message
                Return ""
            End Try

        End If

        'get AppData per user
        'i.e. /user/AppData/local/Microsoft/windows/...
        '------------------------------------------------------------------------------------
        If sConsolePath = "" Then

            ' Reuses the LocalAppData path from the first stage. That stage returned early if
            ' it could not get the path, so the value is set here.
            sFolder = sLocalAppData
            If sFolder <> "" Then
                If Not Right(sFolder, 1) = "\" Then sFolder &= "\"
                sFolder &= "Microsoft\Windows"
            Else
                'do not want to scan whole drive!
            End If
            SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data ""Microsoft\Windows"" folder")
            Try
                If Directory.Exists(sFolder) Then
                    sFound = Directory.GetFiles(sFolder, "console.ini", SearchOption.TopDirectoryOnly)
                    If sFound.Count > 0 Then sConsolePath = sFound(0)
                Else
                End If
            Catch ex As Exception
                msError &= vbNewLine & ex.ToString & " - " & ex.Message
                Return ""
            End Try

        End If

        'Report our 'no-file' problem
        '------------------------------------------------------------------------------------
        If sConsolePath = "" Then

            'Best guess!
            SetKHError(KHErrorCodes.NoConsole, "No console found on system. No other errors.")

        Else

            ' Clears the error left by the last stage that ran.
            ClearKHError()

        End If

        Return sConsolePath

    End Function


    Public Sub New()
        Me.New(True)
    End Sub

#End Region

End Class ' KHData
