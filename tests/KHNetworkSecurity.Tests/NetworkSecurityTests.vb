Imports System.IO
Imports KHNetworkSecurity
Imports Xunit

''' <summary>
''' The file-system jobs of NetworkSecurity on real files and folders in a fresh temporary folder.
''' </summary>
Public Class NetworkSecurityTests
    Implements IDisposable

    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath, "nst" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sFile In Directory.GetFiles(msFolder, "*", SearchOption.AllDirectories)
            File.SetAttributes(sFile, FileAttributes.Normal)
        Next
        Directory.Delete(msFolder, True)
    End Sub

    Private Function MakeFile(sName As String, sText As String) As String
        Dim sPath = Path.Combine(msFolder, sName)
        File.WriteAllText(sPath, sText)
        Return sPath
    End Function

    <Fact>
    Public Sub FileCopyCopiesContentAndTimesAndOverwritesOnlyWhenAsked()
        Dim sSource = MakeFile("a.txt", "first")
        File.SetLastWriteTime(sSource, New Date(2020, 1, 2, 3, 4, 5))
        Dim sTarget = Path.Combine(msFolder, "b.txt")

        NetworkSecurity.FileCopy(sSource, sTarget)
        Assert.Equal("first", File.ReadAllText(sTarget))
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5), NetworkSecurity.FileGetLastWriteTime(sTarget))

        File.WriteAllText(sSource, "second")
        Assert.Throws(Of IOException)(Sub() NetworkSecurity.FileCopy(sSource, sTarget))
        Assert.Equal("first", File.ReadAllText(sTarget))
        NetworkSecurity.FileCopy(sSource, sTarget, True)
        Assert.Equal("second", File.ReadAllText(sTarget))
    End Sub

    <Fact>
    Public Sub FileCopyWithoutKeepingReadOnlyGivesAWritableCopy()
        Dim sSource = MakeFile("ro.txt", "x")
        File.SetAttributes(sSource, FileAttributes.ReadOnly)
        Dim sTarget = Path.Combine(msFolder, "copy.txt")
        NetworkSecurity.FileCopy(sSource, sTarget, False, False)
        Assert.Equal(FileAttributes.ReadOnly, File.GetAttributes(sSource) And FileAttributes.ReadOnly)
        Assert.Equal(0, CInt(File.GetAttributes(sTarget) And FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub FileCopyOfAMissingSourceFailsAndMakesNoFile()
        Dim sTarget = Path.Combine(msFolder, "none.txt")
        Assert.Throws(Of FileNotFoundException)(Sub() NetworkSecurity.FileCopy(Path.Combine(msFolder, "missing.txt"), sTarget, True))
        Assert.False(NetworkSecurity.FileExists(sTarget))
    End Sub

    <Fact>
    Public Sub ACopyThatTheStopwatchListenerStopsIsDeletedAndReported()
        Dim sSource = MakeFile("big.txt", New String("z"c, 3000000))
        Dim sTarget = Path.Combine(msFolder, "big2.txt")
        Dim nStarts As Integer = 0
        Dim oStart As NetworkSecurity.StartStopwatchEventHandler = Sub() nStarts += 1
        Dim oAsk As NetworkSecurity.GetStopwatchMillisecondsEventHandler = Sub(ByRef n As Integer) n = 5000
        AddHandler NetworkSecurity.StartStopwatch, oStart
        AddHandler NetworkSecurity.GetStopwatchMilliseconds, oAsk
        Try
            Assert.Throws(Of TimeoutException)(Sub() NetworkSecurity.LargeFileCopy(sSource, sTarget))
        Finally
            RemoveHandler NetworkSecurity.StartStopwatch, oStart
            RemoveHandler NetworkSecurity.GetStopwatchMilliseconds, oAsk
        End Try
        Assert.Equal(1, nStarts)
        Assert.False(File.Exists(sTarget))
    End Sub

    <Fact>
    Public Sub FileMoveMovesTheFile()
        Dim sSource = MakeFile("m.txt", "moved")
        Dim sTarget = Path.Combine(msFolder, "m2.txt")
        NetworkSecurity.FileMove(sSource, sTarget)
        Assert.False(NetworkSecurity.FileExists(sSource))
        Assert.Equal("moved", NetworkSecurity.FileText(sTarget))
    End Sub

    <Fact>
    Public Sub DeleteFileHardDeletesAReadOnlyFile()
        Dim sFile = MakeFile("locked.txt", "x")
        NetworkSecurity.FileSetAttributes(sFile, FileAttributes.ReadOnly Or FileAttributes.Hidden)
        NetworkSecurity.DeleteFileHard(sFile)
        Assert.False(File.Exists(sFile))
    End Sub

    <Fact>
    Public Sub TextIsWrittenAppendedAndReadInItsEncoding()
        Dim sFile = Path.Combine(msFolder, "t.txt")
        NetworkSecurity.FileWriteAllText(sFile, "Grüße", Text.Encoding.UTF8)
        NetworkSecurity.FileAppendAllText(sFile, " und mehr")
        Assert.Equal("Grüße und mehr", NetworkSecurity.FileReadAllText(sFile, Text.Encoding.UTF8))
        Assert.Equal(NetworkSecurity.FileReadAllText(sFile), NetworkSecurity.FileReadAllText(sFile, Text.Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub AttributesAndTimesAreSetAndRead()
        Dim sFile = MakeFile("at.txt", "x")
        NetworkSecurity.FileSetAttributes(sFile, FileAttributes.ReadOnly)
        Assert.Equal(FileAttributes.ReadOnly, NetworkSecurity.FileGetAttributes(sFile) And FileAttributes.ReadOnly)
        NetworkSecurity.FileSetAttributes(sFile, FileAttributes.Normal)
        Dim dWhen As New Date(2019, 5, 6, 7, 8, 9)
        NetworkSecurity.FileSetLastWriteTime(sFile, dWhen)
        Assert.Equal(dWhen, NetworkSecurity.FileGetLastWriteTime(sFile))
        Assert.Equal(dWhen.ToUniversalTime, NetworkSecurity.FileGetLastWriteTimeUtc(sFile))
        Assert.Equal(6L, NetworkSecurity.FileLength(MakeFile("six.txt", "123456")))
        Assert.Equal("1 KB", NetworkSecurity.GetFileSize(Path.Combine(msFolder, "six.txt")))
    End Sub

    <Fact>
    Public Sub FoldersAreCreatedListedAndDeletedHardWithReadOnlyContent()
        Dim sRoot = Path.Combine(msFolder, "root")
        NetworkSecurity.DirectoryCreate(Path.Combine(sRoot, "one", "deep"))
        NetworkSecurity.DirectoryCreate(Path.Combine(sRoot, "two"))
        File.WriteAllText(Path.Combine(sRoot, "one", "deep", "f.txt"), "x")
        File.SetAttributes(Path.Combine(sRoot, "one", "deep", "f.txt"), FileAttributes.ReadOnly)

        Dim aNames = NetworkSecurity.DirectoryGetDirectories(sRoot).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray
        Assert.Equal({"one", "two"}, aNames)
        Assert.Single(NetworkSecurity.DirectoryGetFiles(sRoot, "*.txt", SearchOption.AllDirectories))
        Assert.Empty(NetworkSecurity.DirectoryGetFiles(sRoot, "*.txt", SearchOption.TopDirectoryOnly))

        NetworkSecurity.DirectoryDelete(sRoot, True, True)
        Assert.False(NetworkSecurity.DirectoryExists(sRoot))
    End Sub

    <Fact>
    Public Sub AFileHeldOpenIsInUseUntilItIsLetGo()
        Dim sFile = MakeFile("busy.txt", "x")
        Using oHold As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.True(NetworkSecurity.FileIsInUse(sFile))
            Assert.False(NetworkSecurity.TryFileAccess(sFile))
        End Using
        Assert.False(NetworkSecurity.FileIsInUse(sFile))
        Assert.True(NetworkSecurity.TryFileAccess(sFile))
        Assert.False(NetworkSecurity.FileIsInUse(Path.Combine(msFolder, "missing.txt")))
    End Sub

End Class
