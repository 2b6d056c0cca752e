Imports System.IO
Imports KHAzureFunctions
Imports Xunit
Imports Code = KHAzureFunctions.AzureResult.AzureResultCode

''' <summary>
''' The blob jobs against the local storage emulator (azurite) that .ci/run starts on 127.0.0.1:10000.
''' </summary>
Public Class AzureFunctionsTests
    Implements IDisposable

    Private ReadOnly msContainer As String = "t" & Guid.NewGuid.ToString("N")
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath, "azt" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        AzureFunctions.AccountName = "devstoreaccount1"
        AzureFunctions.AccountKey = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw=="
        AzureFunctions.BlobEndpoint = If(Environment.GetEnvironmentVariable("AZURITE_BLOB_ENDPOINT"), "http://127.0.0.1:10000/devstoreaccount1")
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
    End Sub

    Private Function MakeFile(sName As String, sText As String, dWritten As Date) As String
        Dim sPath = Path.Combine(msFolder, sName)
        File.WriteAllText(sPath, sText)
        File.SetLastWriteTime(sPath, dWritten)
        Return sPath
    End Function

    <Fact>
    Public Sub UploadCreatesTheContainerAndTheBlobThenExistsAndDownloadReturnIt()
        Dim sSource = MakeFile("note.txt", "hello blob", New Date(2021, 3, 4, 5, 6, 7))
        Assert.Equal(Code.Ok, AzureFunctions.UploadDocumentToAzure(sSource, "a\note.txt", msContainer).ErrorCode)
        Assert.Equal(Code.Ok, AzureFunctions.ContainerExistsInAzure(msContainer).ErrorCode)
        Assert.Equal(Code.Ok, AzureFunctions.DocumentExistsInAzure("a\note.txt", msContainer).ErrorCode)

        Dim sTarget = Path.Combine(msFolder, "down")
        Directory.CreateDirectory(sTarget)
        Assert.Equal(Code.Ok, AzureFunctions.DownloadDocumentFromAzure("a\note.txt", msContainer, sTarget, "copy.txt").ErrorCode)
        Assert.Equal("hello blob", File.ReadAllText(Path.Combine(sTarget, "copy.txt")))
    End Sub

    <Fact>
    Public Sub FileTimesComeFromTheUploadedWriteTimeAndTheCallersKeys()
        Dim dWritten = New Date(2020, 1, 2, 3, 4, 5)
        AzureFunctions.UploadDocumentToAzure(MakeFile("t.docx", "x", dWritten), "t.docx", msContainer)
        Dim oResult As AzureResult = Nothing

        Assert.Equal(dWritten, AzureFunctions.GetDocumentFileTime("t.docx", msContainer, AzureFunctions.FileTimeValue.LastWriteTime, oResult))
        Assert.Equal(Code.Ok, oResult.ErrorCode)
        Assert.Equal(dWritten.ToUniversalTime, AzureFunctions.GetDocumentFileTime("t.docx", msContainer, AzureFunctions.FileTimeValue.LastWriteTimeUtc, oResult))
        Dim dCreated = AzureFunctions.GetDocumentFileTime("t.docx", msContainer, AzureFunctions.FileTimeValue.CreationTime, oResult)
        Assert.True(Math.Abs((dCreated - Date.UtcNow).TotalMinutes) < 10)

        ' The caller's keys are applied after LastModified, so they override it; an update rewrites them.
        Dim oMeta As New AzureMetaData From {{"LastModified", "19991231235958"}}
        Assert.Equal(Code.Ok, AzureFunctions.UpdateDocumentMetadataToAzure("t.docx", msContainer, oMeta).ErrorCode)
        Assert.Equal(New Date(1999, 12, 31, 23, 59, 58), AzureFunctions.GetDocumentFileTime("t.docx", msContainer, AzureFunctions.FileTimeValue.LastWriteTime, oResult))
        AzureFunctions.UploadDocumentToAzure(MakeFile("u.docx", "x", dWritten), "u.docx", msContainer, oMeta)
        Assert.Equal(New Date(1999, 12, 31, 23, 59, 58), AzureFunctions.GetDocumentFileTime("u.docx", msContainer, AzureFunctions.FileTimeValue.LastWriteTime, oResult))
    End Sub

    <Fact>
    Public Sub TheUtcWriteTimeOfABlobWithoutTheWriteTimeEntryIsTheServersTime()
        ' An empty caller key removes the entry, so the server's time is given. A zone away from UTC
        ' (Mono reads TZ) makes a shift by the local offset show.
        Dim sZone = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo")
        TimeZoneInfo.ClearCachedData()
        Try
            Dim oMeta As New AzureMetaData From {{"LastModified", ""}}
            AzureFunctions.UploadDocumentToAzure(MakeFile("s.docx", "x", New Date(2020, 1, 2)), "s.docx", msContainer, oMeta)
            Dim oResult As AzureResult = Nothing

            Dim dUtc = AzureFunctions.GetDocumentFileTime("s.docx", msContainer, AzureFunctions.FileTimeValue.LastWriteTimeUtc, oResult)

            Assert.Equal(Code.Ok, oResult.ErrorCode)
            Assert.True(Math.Abs((dUtc - Date.UtcNow).TotalMinutes) < 10, dUtc.ToString("o") & " against " & Date.UtcNow.ToString("o"))
        Finally
            Environment.SetEnvironmentVariable("TZ", sZone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub ADownloadIsStampedWithTheServersTimeInAZoneAwayFromUtc()
        Dim sZone = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo")
        TimeZoneInfo.ClearCachedData()
        Try
            AzureFunctions.UploadDocumentToAzure(MakeFile("z.txt", "x", New Date(2020, 1, 2)), "z.txt", msContainer)

            Assert.Equal(Code.Ok, AzureFunctions.DownloadDocumentFromAzure("z.txt", msContainer, msFolder, "z2.txt").ErrorCode)

            Dim dStamp = File.GetLastWriteTimeUtc(Path.Combine(msFolder, "z2.txt"))
            Assert.True(Math.Abs((dStamp - Date.UtcNow).TotalMinutes) < 10, dStamp.ToString("o") & " against " & Date.UtcNow.ToString("o"))
        Finally
            Environment.SetEnvironmentVariable("TZ", sZone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub AContainerThatUploadMakesIsNotReadableWithoutTheKey()
        AzureFunctions.UploadDocumentToAzure(MakeFile("p.pdf", "x", Date.Now), "p.pdf", msContainer)
        Dim oAccount = Microsoft.WindowsAzure.Storage.CloudStorageAccount.Parse(String.Format("DefaultEndpointsProtocol=http;AccountName={0};AccountKey={1};BlobEndpoint={2}", AzureFunctions.AccountName, AzureFunctions.AccountKey, AzureFunctions.BlobEndpoint))
        Dim oPermissions = oAccount.CreateCloudBlobClient.GetContainerReference(msContainer).GetPermissions
        Assert.Equal(Microsoft.WindowsAzure.Storage.Blob.BlobContainerPublicAccessType.Off, oPermissions.PublicAccess)
    End Sub

    <Fact>
    Public Sub MetadataForAMissingBlobIsReportedAsAFailure()
        AzureFunctions.GetOrCreateAzureContainer(msContainer)
        Dim oMeta As New AzureMetaData From {{"FileName", "x.docx"}}
        Assert.Equal(Code.BlockBlobFailure, AzureFunctions.UpdateDocumentMetadataToAzure("none.docx", msContainer, oMeta).ErrorCode)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBlobAndAMissingBlobOrContainerIsReported()
        AzureFunctions.UploadDocumentToAzure(MakeFile("d.pdf", "x", Date.Now), "d.pdf", msContainer)
        Assert.Equal(Code.Ok, AzureFunctions.DeleteAzureDocument("d.pdf", msContainer).ErrorCode)
        Assert.Equal(Code.BlockBlobExistenceFailure, AzureFunctions.DocumentExistsInAzure("d.pdf", msContainer).ErrorCode)
        Assert.Equal(Code.BlockBlobExistenceFailure, AzureFunctions.DownloadDocumentFromAzure("d.pdf", msContainer, msFolder, "d.pdf").ErrorCode)

        Dim sMissing = "m" & Guid.NewGuid.ToString("N")
        Assert.Equal(Code.BlobContainerExistenceFailure, AzureFunctions.ContainerExistsInAzure(sMissing).ErrorCode)
        Assert.Equal(Code.BlobContainerExistenceFailure, AzureFunctions.DocumentExistsInAzure("d.pdf", sMissing).ErrorCode)
        Assert.Equal(Code.SourceFileFailure, AzureFunctions.UploadDocumentToAzure(Path.Combine(msFolder, "none.txt"), "n.txt", msContainer).ErrorCode)
    End Sub

    <Fact>
    Public Sub TheOtherCaseOfTheExtensionIsTriedButNotAMixedOne()
        AzureFunctions.UploadDocumentToAzure(MakeFile("c.PDF", "x", Date.Now), "c.PDF", msContainer)
        Assert.Equal(Code.Ok, AzureFunctions.DocumentExistsInAzure("c.pdf", msContainer).ErrorCode)
        Assert.Equal(Code.BlockBlobExistenceFailure, AzureFunctions.DocumentExistsInAzure("c.Pdf", msContainer).ErrorCode)
        Assert.Equal(Code.Ok, AzureFunctions.DeleteAzureDocument("c.pdf", msContainer).ErrorCode)
        Assert.Equal(Code.BlockBlobExistenceFailure, AzureFunctions.DocumentExistsInAzure("c.PDF", msContainer).ErrorCode)
    End Sub

    <Fact>
    Public Sub GetOrCreateMakesAMissingContainer()
        Dim sNew = "g" & Guid.NewGuid.ToString("N")
        Assert.Equal(Code.BlobContainerExistenceFailure, AzureFunctions.ContainerExistsInAzure(sNew).ErrorCode)
        Assert.Equal(Code.Ok, AzureFunctions.GetOrCreateAzureContainer(sNew).ErrorCode)
        Assert.Equal(Code.Ok, AzureFunctions.ContainerExistsInAzure(sNew).ErrorCode)
        Assert.Equal(Code.Ok, AzureFunctions.GetOrCreateAzureContainer(sNew).ErrorCode)
    End Sub

End Class
