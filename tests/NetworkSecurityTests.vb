Imports KHNetworkSecurity

Public Class NetworkSecurityTests
    ''' <summary>
    ''' The folder is named once per instance but not created. Each test that needs it creates it
    ''' and deletes it at the end.
    ''' </summary>
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "NetworkSecurityTests" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Files are written through NetworkSecurity itself, so its folder must already exist.
    ''' </summary>
    Private Function NewFile(ByVal sName As String, ByVal sText As String) As String
        Dim sPath As String = Path.Combine(msFolder, sName)
        NetworkSecurity.FileWriteAllText(sPath, sText)
        Return sPath
    End Function

    ''' <summary>
    ''' The timed copy runs only while FastCopyThread is the calling thread.
    ''' </summary>
    Private Shared Sub TimedCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean)
        ' The calling thread is registered before the copy and cleared in Finally, so a failed
        ' copy does not leave it set for later tests. The copy is given a 30-second limit.
        NetworkSecurity.FastCopyThread = Threading.Thread.CurrentThread
        Try
            NetworkSecurity.FileCopy(sSource, sTarget, bOverwrite, TimeSpan.FromSeconds(30), True)
        Finally
            NetworkSecurity.FastCopyThread = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DirectoryAndFileOperationsWorkOnPlainPaths()
        ' The folder has not been created yet, so this checks that a missing folder reports False.
        Assert.False(NetworkSecurity.DirectoryExists(msFolder))
        NetworkSecurity.DirectoryCreate(msFolder)
        Assert.True(NetworkSecurity.DirectoryExists(msFolder))
        Dim sFile As String = NewFile("a.txt", "hello")
        Assert.True(NetworkSecurity.FileExists(sFile))
        ' Five is the character count of "hello", so the test expects one byte per character and
        ' no preamble.
        Assert.Equal(5L, CLng(NetworkSecurity.FileLength(sFile)))
        Assert.Equal("hello", NetworkSecurity.FileReadAllText(sFile))
        ' The new file is expected to be the only entry, with its full path.
        Assert.Equal({sFile}, NetworkSecurity.DirectoryGetFiles(msFolder))
        NetworkSecurity.DeleteFileHard(sFile)
        Assert.False(NetworkSecurity.FileExists(sFile))
        ' Non-recursive delete, which works here only because the file was just deleted.
        NetworkSecurity.DirectoryDelete(msFolder)
        Assert.False(NetworkSecurity.DirectoryExists(msFolder))
    End Sub

    <Fact>
    Public Sub EveryCopyOverloadAndMoveCarryTheContent()
        NetworkSecurity.DirectoryCreate(msFolder)
        Dim sSource As String = NewFile("source.txt", "content")
        ' Each overload copies to its own numbered target, .1 to .6, so the loop below can check
        ' every one.
        NetworkSecurity.FileCopy(sSource, sSource & ".1")
        NetworkSecurity.FileCopy(sSource, sSource & ".2", False)
        NetworkSecurity.FileCopy(sSource, sSource & ".3", False, True)
        TimedCopy(sSource, sSource & ".4", False)
        NetworkSecurity.LargeFileCopy(sSource, sSource & ".5")
        NetworkSecurity.LargeFileCopy(sSource, sSource & ".6", False)
        For nCopy As Integer = 1 To 6
            Assert.Equal("content", File.ReadAllText(sSource & "." & nCopy))
        Next
        ' Moving .1 is expected to leave no file at the old path and the content at the new one.
        NetworkSecurity.FileMove(sSource & ".1", sSource & ".moved")
        Assert.False(File.Exists(sSource & ".1"))
        Assert.Equal("content", File.ReadAllText(sSource & ".moved"))
        NetworkSecurity.DirectoryDelete(msFolder, True)
    End Sub

    <Fact>
    Public Sub CopiesReportAMissingSourceAndAnEmptyPath()
        NetworkSecurity.DirectoryCreate(msFolder)
        Dim sMissing As String = Path.Combine(msFolder, "missing.txt")
        ' A missing source is expected to raise FileNotFoundException from both copy methods
        ' without creating the target.
        Assert.Throws(Of FileNotFoundException)(Sub() NetworkSecurity.FileCopy(sMissing, sMissing & ".copy", True, False))
        Assert.Throws(Of FileNotFoundException)(Sub() NetworkSecurity.LargeFileCopy(sMissing, sMissing & ".copy", True))
        Assert.False(File.Exists(sMissing & ".copy"))
        ' Assert.Throws matches the exact type, so empty paths are expected to raise a plain
        ' Exception with these messages.
        Assert.Equal("No Source specified", Assert.Throws(Of Exception)(Sub() NetworkSecurity.FileCopy("", sMissing, True, False)).Message)
        Assert.Equal("No Target specified", Assert.Throws(Of Exception)(Sub() NetworkSecurity.FileCopy(NewFile("s.txt", "x"), "", True, False)).Message)
        ' An empty path is expected to report False rather than throw, while creating a folder
        ' from an empty path throws.
        Assert.False(NetworkSecurity.FileExists(""))
        Assert.Throws(Of ArgumentException)(Sub() NetworkSecurity.DirectoryCreate(""))
        NetworkSecurity.DirectoryDelete(msFolder, True)
    End Sub

    <Fact>
    Public Sub AnExistingTargetIsReplacedWithOverwriteAndRefusedWithout()
        NetworkSecurity.DirectoryCreate(msFolder)
        Dim sSource As String = NewFile("source.txt", "new")
        ' The target's old text is longer than the new text, so an exact "new" afterwards shows
        ' that the overwrite also truncated it.
        Dim sTarget As String = NewFile("target.txt", "old longer text")
        NetworkSecurity.FileCopy(sSource, sTarget, True)
        Assert.Equal("new", File.ReadAllText(sTarget))
        Dim sLargeTarget As String = NewFile("large.txt", "old longer text")
        NetworkSecurity.LargeFileCopy(sSource, sLargeTarget, True)
        Assert.Equal("new", File.ReadAllText(sLargeTarget))
        Dim sTimedTarget As String = NewFile("timed.txt", "old longer text")
        TimedCopy(sSource, sTimedTarget, True)
        Assert.Equal("new", File.ReadAllText(sTimedTarget))
        ' Without overwrite, an existing target is expected to be refused with IOException by each
        ' copy method, the two-argument LargeFileCopy included.
        Assert.Throws(Of IOException)(Sub() NetworkSecurity.FileCopy(NewFile("next.txt", "NEXT"), sTarget, False))
        Assert.Throws(Of IOException)(Sub() TimedCopy(NewFile("next.txt", "NEXT"), sTarget, False))
        Assert.Throws(Of IOException)(Sub() NetworkSecurity.LargeFileCopy(NewFile("next.txt", "NEXT"), sTarget))
        ' The refused copies are expected to have left the target as the first overwrite made it.
        Assert.Equal("new", File.ReadAllText(sTarget))
        NetworkSecurity.DirectoryDelete(msFolder, True)
    End Sub

    <Fact>
    Public Sub CredentialPairsRefuseAWrongToken()
        ' A wrong token is expected to yield an encrypted refusal text, not the stored credential.
        Assert.Equal("NoClientDocumentSecurityUserNameForYou", GalvoNix.Encryption.Decrypt(NetworkSecurity.GetClientDocumentsSecurityUserName("wrong")))
        Assert.Equal("NoClientDocumentSecurityUserNameForYou", GalvoNix.Encryption.Decrypt(NetworkSecurity.GetClientDocumentsSecurityPassword("wrong")))
        Assert.Equal("NoPrecedentsSecurityUserNameForYou", GalvoNix.Encryption.Decrypt(NetworkSecurity.GetPrecedentsSecurityUserName("wrong")))
        Assert.Equal("NoPrecedentsSecurityPasswordForYou", GalvoNix.Encryption.Decrypt(NetworkSecurity.GetPrecedentsSecurityPassword("wrong")))
        ' The valid token is a fixed prefix plus today's date as yyyyMMdd, encrypted.
        Dim sToday As String = Date.Today.ToString("yyyyMMdd")
        ' These setters are called with a wrong token. The reads below use the valid token and
        ' expect an empty value, so nothing from these calls may be stored.
        NetworkSecurity.SetClientDocumentsSecurityUserName("wrong", GalvoNix.Encryption.Encrypt("CORP\intruder"))
        NetworkSecurity.SetPrecedentsSecurityPassword("wrong", GalvoNix.Encryption.Encrypt("intruder"))
        Assert.Equal("", GalvoNix.Encryption.Decrypt(NetworkSecurity.GetClientDocumentsSecurityUserName(GalvoNix.Encryption.Encrypt("KHFramework42GetClientDocumentSecurityUserName" & sToday))))
        Assert.Equal("", GalvoNix.Encryption.Decrypt(NetworkSecurity.GetPrecedentsSecurityPassword(GalvoNix.Encryption.Encrypt("KHFramework42GetPrecedentsSecurityPassword" & sToday))))
    End Sub

    <Fact>
    Public Sub FolderAccessOnALocalPathWithoutFolderSecurityRaisesNoError()
        ' Neither the file nor the folder is created, since only the local-path branch is
        ' exercised.
        Dim sFile As String = Path.Combine(msFolder, "local.txt")
        ' LocalPath is set so that the file counts as local, and it is reset in Finally so that
        ' other tests see no local path.
        NetworkSecurity.LocalPath = msFolder
        Try
            NetworkSecurity.FileGetFolderAccess(sFile)
            NetworkSecurity.FileRevokeFolderAccess(sFile)
        Finally
            NetworkSecurity.LocalPath = String.Empty
        End Try
    End Sub

    ' Copies that cannot be completed.

    <Fact>
    Public Sub CopiesAndTheMoveOfALockedSourceRaiseAndLeaveNoTarget()
        NetworkSecurity.DirectoryCreate(msFolder)
        Dim sSource As String = NewFile("source.txt", "content")
        Dim sTarget As String = Path.Combine(msFolder, "target.txt")
        ' FileShare.None holds the source exclusively, so every read of it fails until the Using
        ' block ends.
        Using oLock As New FileStream(sSource, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Throws(Of IOException)(Sub() TimedCopy(sSource, sTarget, False))
            Assert.Throws(Of IOException)(Sub() NetworkSecurity.LargeFileCopy(sSource, sTarget))
            Assert.Throws(Of IOException)(Sub() NetworkSecurity.FileMove(sSource, sTarget))
        End Using
        ' After the lock is released, the failed calls are expected to have left no target and the
        ' source unchanged.
        Assert.False(File.Exists(sTarget))
        Assert.Equal("content", File.ReadAllText(sSource))
        NetworkSecurity.DirectoryDelete(msFolder, True)
    End Sub

    <Fact>
    Public Sub CopiesAndTheMoveIntoAMissingFolderRaiseAndKeepTheSource()
        NetworkSecurity.DirectoryCreate(msFolder)
        Dim sSource As String = NewFile("source.txt", "content")
        ' The target's folder does not exist and none of the calls may create it.
        Dim sTarget As String = Path.Combine(msFolder, "missing", "target.txt")
        ' ThrowsAny also accepts subclasses such as DirectoryNotFoundException.
        Assert.ThrowsAny(Of IOException)(Sub() TimedCopy(sSource, sTarget, False))
        Assert.ThrowsAny(Of IOException)(Sub() NetworkSecurity.LargeFileCopy(sSource, sTarget))
        Assert.ThrowsAny(Of IOException)(Sub() NetworkSecurity.FileMove(sSource, sTarget))
        Assert.Equal("content", File.ReadAllText(sSource))
        NetworkSecurity.DirectoryDelete(msFolder, True)
    End Sub

    ''' <summary>
    ''' Counts the calls the handler below receives. It belongs to the instance, so it starts at 0
    ''' in each test.
    ''' </summary>
    Private mnStopwatchCalls As Integer = 0

    ''' <summary>
    ''' The first call leaves the milliseconds as given, and every later call reports 5000.
    ''' </summary>
    Private Sub FiveSecondsPassAfterTheRead(ByRef nMilliSeconds As Integer)
        mnStopwatchCalls += 1
        If mnStopwatchCalls > 1 Then nMilliSeconds = 5000
    End Sub

    <Fact>
    Public Sub AStoppedTimedCopyRaises()
        NetworkSecurity.DirectoryCreate(msFolder)
        Dim sSource As String = NewFile("source.txt", "content")
        Dim sTarget As String = Path.Combine(msFolder, "target.txt")
        ' The calling thread is not registered as FastCopyThread here, so the timed copy is
        ' expected to be cancelled before any target exists.
        Assert.Throws(Of OperationCanceledException)(Sub() NetworkSecurity.FileCopy(sSource, sTarget, False, TimeSpan.FromSeconds(30), True))
        Assert.False(File.Exists(sTarget))
        ' The shared event is hooked so that the copy sees 5000 ms from its second reading on, and
        ' it is unhooked in Finally so that other tests see real times.
        AddHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf FiveSecondsPassAfterTheRead
        Try
            Assert.Throws(Of OperationCanceledException)(Sub() TimedCopy(sSource, sTarget, False))
        Finally
            RemoveHandler NetworkSecurity.GetStopwatchMilliseconds, AddressOf FiveSecondsPassAfterTheRead
        End Try
        ' The cancelled copy is expected to have created the target but left it with no content.
        Assert.Equal("", File.ReadAllText(sTarget))
        NetworkSecurity.DirectoryDelete(msFolder, True)
    End Sub

    <Fact>
    Public Sub TheLargeCopyOfAnEmptySourceGivesAnEmptyTarget()
        NetworkSecurity.DirectoryCreate(msFolder)
        ' An empty source checks that LargeFileCopy still creates the target when there is nothing
        ' to read.
        Dim sSource As String = NewFile("empty.txt", "")
        NetworkSecurity.LargeFileCopy(sSource, sSource & ".copy")
        Assert.Equal("", File.ReadAllText(sSource & ".copy"))
        NetworkSecurity.DirectoryDelete(msFolder, True)
    End Sub
End Class
