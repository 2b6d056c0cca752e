Imports System.IO
Imports LanneVan
Imports Xunit

''' <summary>
''' What Pose does before its licence step: the checks of source and target, and the start of the
''' brief job (its temp folder, the clean-up of old files, reading the request). The licence is
''' refused here, so every job stops at that step.
''' </summary>
Public Class PoseTests
    Implements IDisposable

    ' Pose's temp folder; the run settings give the tests a temp folder of their own.
    Private Shared ReadOnly msTemp As String = Path.Combine(Path.GetTempPath, "LanneVanTemp")
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath, "work" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
        If Directory.Exists(msTemp) Then
            For Each sFile In Directory.GetFiles(msTemp)
                File.Delete(sFile)
            Next
        End If
    End Sub

    Private Function MakeFile(sName As String, sText As String) As String
        Dim sPath = Path.Combine(msFolder, sName)
        File.WriteAllText(sPath, sText)
        Return sPath
    End Function

    <Fact>
    Public Sub ConvertToPDFRefusesAMissingSourceAndASourceWithoutExtension()
        Dim oMissing As ConverterResult = Pose.ConvertToPDF(Path.Combine(msFolder, "gone.docx"), msFolder)
        Dim oNoExtension As ConverterResult = Pose.ConvertToPDF(MakeFile("notes", "text"), msFolder)

        Assert.Equal(Pose.ConverterResponse.filenotfound, oMissing.Response)
        Assert.Equal(Pose.ConverterResponse.filetypenotsupported, oNoExtension.Response)
        Assert.Equal({Path.Combine(msFolder, "notes")}, Directory.GetFiles(msFolder))
    End Sub

    <Fact>
    Public Sub ConvertToPDFRefusesATargetNameWithExtensionAndKeepsAnExistingTarget()
        Dim sSource = MakeFile("letter.docx", "word")
        Dim sExisting = MakeFile("letter.pdf", "earlier")

        Dim oNamed As ConverterResult = Pose.ConvertToPDF(sSource, msFolder, "letter.pdf", True)
        Dim oExists As ConverterResult = Pose.ConvertToPDF(sSource, msFolder, String.Empty, False)

        Assert.Equal(Pose.ConverterResponse.targetfilenamemustnothaveanextension, oNamed.Response)
        Assert.Equal(Pose.ConverterResponse.targetfilealreadyexists, oExists.Response)
        Assert.Equal("earlier", File.ReadAllText(sExisting))
    End Sub

    <Fact>
    Public Sub IsValidPDFIsFalseForAFileThatIsNotThere()
        Assert.False(Pose.IsValidPDF(Path.Combine(msFolder, "gone.pdf"), String.Empty))
    End Sub

    <Fact>
    Public Sub ProduceBrief64ClearsOldFilesAndStaleProgressAndDoesNothingWithoutARequest()
        Directory.CreateDirectory(msTemp)
        Dim sOld = Path.Combine(msTemp, "TOC20200101000000.pdf")
        File.WriteAllText(sOld, "old")
        File.SetLastWriteTime(sOld, Date.Now.AddDays(-2))
        Dim sRecent = Path.Combine(msTemp, "TOC.pdf")
        File.WriteAllText(sRecent, "recent")
        File.SetLastWriteTime(sRecent, Date.Now.AddHours(-23))
        File.WriteAllText(Path.Combine(msTemp, "BriefProgress.xml"), "<Progress stage=""Producing Brief""/>")

        Pose.ProduceBrief64()

        Assert.Equal({sRecent}, Directory.GetFiles(msTemp))
    End Sub

    <Fact>
    Public Sub ProduceBrief64ReadsTheRequestAndStopsAtTheLicenceStep()
        Dim sDocument = MakeFile("Document.pdf", "%PDF-1.4")
        Directory.CreateDirectory(msTemp)
        File.WriteAllText(Path.Combine(msTemp, "BriefRequest.xml"),
            "<BriefRequest folder=""" & msFolder & """ pdf=""true""><Document section=""1"" sectionname=""Pleadings"" name=""Claim"" date=""2024-01-31"" path=""" & sDocument & """/></BriefRequest>")

        Assert.ThrowsAny(Of Exception)(Sub() Pose.ProduceBrief64())

        Dim oProgress As New Xml.XmlDocument
        oProgress.Load(Path.Combine(msTemp, "BriefProgress.xml"))
        Assert.Equal("Counting Pages", oProgress.DocumentElement.GetAttribute("stage"))
        Assert.False(File.Exists(Path.Combine(msFolder, "Brief.pdf")))
    End Sub
End Class
