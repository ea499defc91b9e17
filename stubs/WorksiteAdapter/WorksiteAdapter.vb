' Stand-in for the document-management adapter (namespace PbsKeyhouseIntegration) that
' IManageHandler uses. It talks to no server: Connect picks the local folder
'     <LocalApplicationData>\WorksiteAdapter\<server>
' (the server name with "https://" and characters not allowed in a file name replaced) and takes
' any user and password. ImportDocument gives the document the next number as its id and stores it
' as <server folder>\<id>\<file name>, with profile.ini beside it: INI-like text, section
' [Profile], holding Database, FileName, DestinationFolderPath and one line for each profile
' attribute (Type=WORDX, Custom4=<client>, Custom5=<matter>, ...). SearchDocumentsByClientAndMatter
' reads the profiles back and matches Custom4/Custom5 with the client and matter (and the database
' when one is given), ignoring case; Custom13, Custom14, Custom15 and Custom21 are read from the
' profile when someone has written them there. There is one version of each document. GetCopy copies
' the document into the folder asked for and fails when a file of that name is already there.
' CheckOutDocument copies it, overwriting, into <temp>\WorksiteAdapterCheckOut.
Imports System.IO

Public Class WorksiteAdapter

    Private Const msPROFILE_FILE As String = "profile.ini"

    Private msFolder As String = Nothing
    Private msUser As String = String.Empty

    Public Property MaxRowsForSearch As Integer = 0
    Public Property MaxRowsNonSearch As Integer = 0

    Public Sub Connect(ByVal sServer As String)
        Connect(sServer, String.Empty, String.Empty)
    End Sub

    Public Sub Connect(ByVal sServer As String, ByVal sUser As String, ByVal sPassword As String)
        If String.IsNullOrEmpty(sServer) OrElse sServer.Trim = String.Empty Then Throw New ArgumentException("A server is required.", "sServer")
        Dim sBase As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrEmpty(sBase) Then sBase = Path.GetTempPath()
        Dim sFolder As String = Path.Combine(sBase, "WorksiteAdapter", SafeName(sServer))
        Directory.CreateDirectory(sFolder)
        msFolder = sFolder
        msUser = If(sUser, String.Empty)
    End Sub

    Public Sub Disconnect()
        msFolder = Nothing
        msUser = String.Empty
    End Sub

    ''' <summary>Stores the file with its profile and returns the new document id.</summary>
    Public Function ImportDocument(ByVal oInput As Domain.ImportDocumentInput) As String
        CheckConnected()
        If Not File.Exists(oInput.FilePath) Then Throw New FileNotFoundException("The file to import was not found.", oInput.FilePath)

        Dim nId As Integer = 1
        For Each sDir As String In Directory.GetDirectories(msFolder)
            Dim nExisting As Integer
            If Integer.TryParse(Path.GetFileName(sDir), nExisting) AndAlso nExisting >= nId Then nId = nExisting + 1
        Next
        Dim sDocFolder As String = Path.Combine(msFolder, nId.ToString)
        Directory.CreateDirectory(sDocFolder)
        Dim sFileName As String = Path.GetFileName(oInput.FilePath)
        File.Copy(oInput.FilePath, Path.Combine(sDocFolder, sFileName))

        Dim oProfile As New Dictionary(Of String, String)
        oProfile.Item("Database") = oInput.DatabaseName
        oProfile.Item("FileName") = sFileName
        oProfile.Item("DestinationFolderPath") = oInput.DestinationFolderPath
        If oInput.ProfileAttributes IsNot Nothing Then
            For Each oPair As KeyValuePair(Of Domain.ProfileAttribute, String) In oInput.ProfileAttributes
                oProfile.Item(oPair.Key.ToString) = oPair.Value
            Next
        End If
        WriteProfile(sDocFolder, oProfile)
        Return nId.ToString
    End Function

    Public Function SearchDocumentsByClientAndMatter(ByVal oInput As Domain.SearchDocumentsByClientAndMatterInput) As Domain.Documents
        CheckConnected()
        Dim oDocs As New Domain.Documents
        Dim oIds As IEnumerable(Of Integer) = Directory.GetDirectories(msFolder) _
            .Select(Function(sDir) Path.GetFileName(sDir)) _
            .Where(Function(sName) IsDocumentId(sName)) _
            .Select(Function(sName) CInt(sName)).OrderBy(Function(n) n)
        For Each nId As Integer In oIds
            If MaxRowsForSearch > 0 AndAlso oDocs.Count >= MaxRowsForSearch Then Exit For
            Dim sDocFolder As String = Path.Combine(msFolder, nId.ToString)
            Dim oProfile As Dictionary(Of String, String) = ReadProfile(sDocFolder)
            If oProfile Is Nothing Then Continue For
            If Not String.IsNullOrEmpty(oInput.Database) AndAlso Not SameText(Value(oProfile, "Database"), oInput.Database) Then Continue For
            If Not SameText(Value(oProfile, "Custom4"), oInput.ClientId) OrElse Not SameText(Value(oProfile, "Custom5"), oInput.MatterId) Then Continue For

            Dim oDoc As New Domain.Document
            oDoc.Id = nId.ToString
            oDoc.Description = Value(oProfile, "Description")
            oDoc.TypeId = Value(oProfile, "Type")
            oDoc.ClassId = Value(oProfile, "ClassId")
            oDoc.Custom13 = Value(oProfile, "Custom13")
            oDoc.Custom14 = Value(oProfile, "Custom14")
            oDoc.Custom15 = Value(oProfile, "Custom15")
            Dim dSent As Date
            If Date.TryParse(Value(oProfile, "Custom21"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dSent) Then oDoc.Custom21 = dSent
            oDoc.FileModifyDate = File.GetLastWriteTime(Path.Combine(sDocFolder, Value(oProfile, "FileName")))
            oDocs.Add(oDoc)
        Next
        Return oDocs
    End Function

    Public Function GetCopy(ByVal oInput As Domain.GetCopyInput) As Domain.GetCopyOutput
        Dim oOutput As New Domain.GetCopyOutput
        If String.IsNullOrEmpty(oInput.Path) Then Throw New ArgumentException("A folder to copy to is required.")
        oOutput.FilePath = CopyDocument(oInput.DocumentId, oInput.Path, False)
        Return oOutput
    End Function

    Public Function CheckOutDocument(ByVal oInput As Domain.CheckOutDocumentInput) As Domain.CheckOutDocumentOutput
        Dim oOutput As New Domain.CheckOutDocumentOutput
        oOutput.FilePath = CopyDocument(oInput.DocumentId, Path.Combine(Path.GetTempPath(), "WorksiteAdapterCheckOut"), True)
        Return oOutput
    End Function

#Region "Helpers"
    ''' <summary>Copies the stored file of the document into sToFolder and returns the copy's path.</summary>
    Private Function CopyDocument(ByVal sDocumentId As String, ByVal sToFolder As String, ByVal bOverwrite As Boolean) As String
        CheckConnected()
        Dim sId As String = If(sDocumentId, String.Empty).Trim
        Dim sDocFolder As String = Path.Combine(msFolder, sId)
        Dim oProfile As Dictionary(Of String, String) = Nothing
        If IsDocumentId(sId) Then oProfile = ReadProfile(sDocFolder)
        If oProfile Is Nothing Then Throw New ArgumentException("Document " & sDocumentId & " was not found.")

        Directory.CreateDirectory(sToFolder)
        Dim sTarget As String = Path.Combine(sToFolder, Value(oProfile, "FileName"))
        File.Copy(Path.Combine(sDocFolder, Value(oProfile, "FileName")), sTarget, bOverwrite)
        Return sTarget
    End Function

    Private Sub CheckConnected()
        If msFolder Is Nothing Then Throw New InvalidOperationException("Not connected.")
    End Sub

    Private Shared Function IsDocumentId(ByVal sText As String) As Boolean
        Dim nId As Integer
        Return Integer.TryParse(sText, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, nId) AndAlso nId > 0
    End Function

    Private Shared Function SameText(ByVal sA As String, ByVal sB As String) As Boolean
        Return String.Equals(If(sA, String.Empty).Trim, If(sB, String.Empty).Trim, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Value(ByVal oProfile As Dictionary(Of String, String), ByVal sKey As String) As String
        Dim sValue As String = Nothing
        If oProfile.TryGetValue(sKey, sValue) Then Return sValue
        Return String.Empty
    End Function

    ''' <summary>The profile beside a stored document, or Nothing when there is none.</summary>
    Private Shared Function ReadProfile(ByVal sDocFolder As String) As Dictionary(Of String, String)
        Dim sFile As String = Path.Combine(sDocFolder, msPROFILE_FILE)
        If Not File.Exists(sFile) Then Return Nothing
        Dim oProfile As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each sLine As String In File.ReadAllLines(sFile)
            Dim nEquals As Integer = sLine.IndexOf("="c)
            If nEquals > 0 Then oProfile.Item(sLine.Substring(0, nEquals).Trim) = sLine.Substring(nEquals + 1)
        Next
        Return oProfile
    End Function

    Private Shared Sub WriteProfile(ByVal sDocFolder As String, ByVal oProfile As Dictionary(Of String, String))
        Dim oLines As New List(Of String)
        oLines.Add("[Profile]")
        For Each oPair As KeyValuePair(Of String, String) In oProfile
            ' One value to a line, so line breaks inside a value become spaces.
            oLines.Add(oPair.Key & "=" & If(oPair.Value, String.Empty).Replace(vbCr, " ").Replace(vbLf, " "))
        Next
        File.WriteAllLines(Path.Combine(sDocFolder, msPROFILE_FILE), oLines)
    End Sub

    Private Shared Function SafeName(ByVal sServer As String) As String
        Dim sName As String = sServer.Trim
        Dim nScheme As Integer = sName.IndexOf("://")
        If nScheme >= 0 Then sName = sName.Substring(nScheme + 3)
        sName = sName.TrimEnd("/"c, "\"c)
        For Each cBad As Char In Path.GetInvalidFileNameChars().Concat({"/"c, "\"c, ":"c})
            sName = sName.Replace(cBad, "_"c)
        Next
        Return sName
    End Function
#End Region

End Class
