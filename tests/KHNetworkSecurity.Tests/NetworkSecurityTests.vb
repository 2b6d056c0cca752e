Imports System.IO
Imports KHAzureFunctions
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

''' <summary>
''' The documents by track reference in blob storage, against the local storage emulator (azurite)
''' that .ci/run starts. The setting and each track reference's blob come from the database, which
''' is not reached here: the setting is taken as on, and the blobs are named as the lookup names them.
''' </summary>
Public Class NetworkSecurityBlobTests
    Implements IDisposable

    Private Const AccountKey As String = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw=="
    Private ReadOnly msContainer As String = "n" & Guid.NewGuid.ToString("N")
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath, "nsb" & Guid.NewGuid.ToString("N"))
    Private ReadOnly moLookup As Func(Of Integer, Integer, NetworkSecurity.DocumentBlob) = NetworkSecurity.DocumentBlobOf
    Private ReadOnly msCheckoutsFile As String = NetworkSecurity.CheckoutsFile
    Private msFileName As String = "Letter_7.docx"

    Public Sub New()
        AzureFunctions.AccountName = "devstoreaccount1"
        AzureFunctions.AccountKey = AccountKey
        AzureFunctions.BlobEndpoint = If(Environment.GetEnvironmentVariable("AZURITE_BLOB_ENDPOINT"), "http://127.0.0.1:10000/devstoreaccount1")
        Directory.CreateDirectory(msFolder)
        NetworkSecurity.mnUseAzureBlobStorage = 1
        NetworkSecurity.CheckoutsFile = Path.Combine(msFolder, "Checkouts.xml")
        NetworkSecurity.DocumentBlobOf = Function(nTrackReference, nVersion) New NetworkSecurity.DocumentBlob With {
            .Container = msContainer, .Name = "42\" & nTrackReference & If(nVersion > 0, "_V" & nVersion, "") & ".docx", .FileName = msFileName}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        NetworkSecurity.DocumentBlobOf = moLookup
        NetworkSecurity.CheckoutsFile = msCheckoutsFile
        NetworkSecurity.mnUseAzureBlobStorage = 0
        Directory.Delete(msFolder, True)
    End Sub

    Private Function StoredText(nTrackReference As Integer, Optional nVersion As Integer = 0) As String
        Dim sCopy = Path.Combine(msFolder, "stored.docx")
        NetworkSecurity.FileCopy(nTrackReference, nVersion, sCopy)
        Return File.ReadAllText(sCopy)
    End Function

    <Fact>
    Public Sub ACheckedOutDocumentIsFetchedFromItsBlobAndItsChangedCopyCheckedBackInOnceLetGo()
        File.WriteAllText(Path.Combine(msFolder, "first.docx"), "first")
        AzureFunctions.UploadDocumentToAzure(Path.Combine(msFolder, "first.docx"), "42\7.docx", msContainer)
        Assert.Equal("", NetworkSecurity.FileCheckout("\\share\Cases\Letter_8.docx", Nothing, "AB", 8, 0))
        Assert.Equal("\\share\Cases\Letter_7.docx", NetworkSecurity.FileCheckout("\\share\Cases\Letter_7.docx", Nothing, "AB", 7, 0))

        ' The launch fetches the copy that it opens; the user edits it and keeps it open.
        Dim sCopy = Path.Combine(msFolder, "Letter_7.docx")
        NetworkSecurity.FileCopy(7, 0, sCopy)
        Assert.Equal("first", File.ReadAllText(sCopy))
        Using oOpen As New StreamWriter(New FileStream(sCopy, FileMode.Create, FileAccess.Write, FileShare.None))
            oOpen.Write("edited")
            oOpen.Flush()
            NetworkSecurity.ReviewCheckouts("AB")
        End Using
        Assert.Equal("first", StoredText(7))

        NetworkSecurity.ReviewCheckouts("CD")
        Assert.Equal("first", StoredText(7))
        NetworkSecurity.ReviewCheckouts("AB")
        Assert.Equal("edited", StoredText(7))
    End Sub

    <Fact>
    Public Sub ACheckoutThatTheLastSessionLeftIsCheckedInAtTheFirstReviewOfTheNextStart()
        File.WriteAllText(Path.Combine(msFolder, "first.docx"), "first")
        AzureFunctions.UploadDocumentToAzure(Path.Combine(msFolder, "first.docx"), "42\14.docx", msContainer)
        NetworkSecurity.FileCheckout("\\share\Cases\Letter_14.docx", Nothing, "AB", 14, 0)
        Dim sCopy = Path.Combine(msFolder, "Letter_14.docx")
        NetworkSecurity.FileCopy(14, 0, sCopy)
        File.WriteAllText(sCopy, "edited")

        ' The program closes with the copy changed; the next start has only what was kept.
        NetworkSecurity.moCheckouts.Clear()
        NetworkSecurity.mbCheckoutsRead = False
        NetworkSecurity.ReviewCheckouts("AB")
        Assert.Equal("edited", StoredText(14))
    End Sub

    <Fact>
    Public Sub ACheckedOutCopyThatTheProgramDeletesIsCheckedInFirst()
        File.WriteAllText(Path.Combine(msFolder, "first.docx"), "first")
        AzureFunctions.UploadDocumentToAzure(Path.Combine(msFolder, "first.docx"), "42\15.docx", msContainer)
        NetworkSecurity.FileCheckout("\\share\Cases\Letter_15.docx", Nothing, "AB", 15, 1)
        Dim sCopy = Path.Combine(msFolder, "Letter_15.docx")
        NetworkSecurity.FileCopy(15, 1, sCopy)
        File.WriteAllText(sCopy, "edited")

        NetworkSecurity.DeleteFileHard(sCopy, False)
        Assert.False(File.Exists(sCopy))
        Assert.Equal("edited", StoredText(15))
    End Sub

    <Fact>
    Public Sub ADocumentsBlobIsFoundAndDeletedHardAlsoUnderTheMatterGiven()
        Dim sFile = Path.Combine(msFolder, "e.docx")
        File.WriteAllText(sFile, "x")
        AzureFunctions.UploadDocumentToAzure(sFile, "42\12.docx", msContainer)
        AzureFunctions.UploadDocumentToAzure(sFile, "41\12.docx", msContainer)
        Assert.True(NetworkSecurity.FileExists(12, 0, "\\share\Cases\e.docx"))
        Assert.True(NetworkSecurity.FileExists(41, 12, 0, "\\share\Cases\e.docx"))

        NetworkSecurity.DeleteFileHard(41, 12, 0, sFile, False)
        Assert.False(NetworkSecurity.FileExists(41, 12, 0, sFile))
        Assert.True(NetworkSecurity.FileExists(12, 0, sFile))
        NetworkSecurity.DeleteFileHard(12, 0, sFile)
        Assert.False(NetworkSecurity.FileExists(12, 0, sFile))
    End Sub

    <Fact>
    Public Sub ANewVersionKeepsTheCurrentBlobAsTheNextVersionAndStoresTheSourceInItsPlace()
        For Each sText In {"zero", "one", "two"}
            File.WriteAllText(Path.Combine(msFolder, sText & ".docx"), sText)
        Next
        AzureFunctions.UploadDocumentToAzure(Path.Combine(msFolder, "zero.docx"), "42\13_V1.docx", msContainer)
        AzureFunctions.UploadDocumentToAzure(Path.Combine(msFolder, "one.docx"), "42\13.docx", msContainer)
        NetworkSecurity.FileSaveNewVersion(13, Path.Combine(msFolder, "two.docx"), "\\share\Cases\Letter_13.docx", "AB", "")
        Assert.Equal("two", StoredText(13))
        Assert.Equal("one", StoredText(13, 2))
        Assert.Equal("zero", StoredText(13, 1))
        ' Version 3 has no blob of its own: it is the current one.
        Assert.Equal("two", StoredText(13, 3))
    End Sub

    <Fact>
    Public Sub UpdateMetaDataGivesTheBlobTheFileNameOfItsRecord()
        File.WriteAllText(Path.Combine(msFolder, "d.docx"), "x")
        Dim bStored As Boolean
        Dim oError As Exception = Nothing
        NetworkSecurity.FileCopy(Path.Combine(msFolder, "d.docx"), 9, 0, bStored, oError)
        Assert.True(bStored)
        msFileName = "Renamed_9.docx"
        NetworkSecurity.UpdateMetaData(9, 0)

        Dim oAccount = Microsoft.WindowsAzure.Storage.CloudStorageAccount.Parse("DefaultEndpointsProtocol=http;AccountName=devstoreaccount1;AccountKey=" & AccountKey & ";BlobEndpoint=" & AzureFunctions.BlobEndpoint)
        Dim oBlob = oAccount.CreateCloudBlobClient.GetContainerReference(msContainer).GetBlockBlobReference("42\9.docx")
        oBlob.FetchAttributes()
        Assert.Equal("Renamed_9.docx", oBlob.Metadata("FileName"))
    End Sub

End Class
