Imports System.Drawing
Imports System.IO
Imports Xunit

''' <summary>
''' The classic brief generator's mirrors: a document kept as page images in its mirror folder.
''' </summary>
Public Class MirrorTests
    Implements IDisposable

    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "KHBriefAssistantTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
    End Sub

    <Fact>
    Public Sub APictureBecomesTheFirstPage()
        Dim sPicture As String = Path.Combine(msFolder, "Plan.bmp")
        Using oBitmap As New Bitmap(40, 20)
            oBitmap.Save(sPicture, Imaging.ImageFormat.Bmp)
        End Using
        Dim sMirror As String = Path.Combine(msFolder, "Mirror")

        Assert.True(KHBriefAssistant.Functions.CreateMirrorIMG(sPicture, sMirror, String.Empty))

        Using oPage As Image = Image.FromFile(Path.Combine(sMirror, "Page_0001.png"))
            Assert.Equal(40, oPage.Width)
            Assert.Equal(20, oPage.Height)
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentThatCannotBeMirroredGetsANoticePage()
        Dim sMirror As String = Path.Combine(msFolder, "Mirror")
        Dim sMissing As String = Path.Combine(msFolder, "Gone.pdf")

        Assert.False(KHBriefAssistant.Functions.CreateMirrorPDF(sMissing, sMirror, String.Empty, String.Empty))
        Assert.False(KHBriefAssistant.Functions.CreateMirrorIMG(sMissing, sMirror, String.Empty))
        Assert.True(KHBriefAssistant.Functions.CreateMirrorFallback(sMissing, sMirror, String.Empty, String.Empty))

        Assert.Equal({"Page_0001.png"}, Directory.GetFiles(sMirror).Select(Function(s) Path.GetFileName(s)).ToArray())
    End Sub

    <Fact>
    Public Sub TheBriefRequestTakesAMirrorsPagesUpToTheFirstMissingOne()
        Dim sMirror As String = Path.Combine(msFolder, "Mirror")
        Assert.True(KHBriefAssistant.Functions.CreateMirrorFallback(Path.Combine(msFolder, "Gone.pdf"), sMirror, String.Empty, String.Empty))
        File.WriteAllText(Path.Combine(sMirror, "Page_0003.png"), String.Empty)

        Assert.Equal({Path.Combine(sMirror, "Page_0001.png")}, KHBriefAssistant.Functions.MirrorPages(sMirror).ToArray())
    End Sub

End Class
