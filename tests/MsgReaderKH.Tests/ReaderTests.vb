Imports System.Drawing
Imports System.IO
Imports System.Text
Imports BitMiracle.LibTiff.Classic
Imports OpenMcdf
Imports Xunit

''' <summary>
''' The preview's readers on files made here: an Outlook message as an HTML page, and the pages of a
''' TIFF as PNG files, the way the preview calls them.
''' </summary>
Public Class ReaderTests
    Implements IDisposable

    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath, "mrt" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msTempGuid As String = "KHPTSF\" & Guid.NewGuid.ToString("N")

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
        Dim sExtracted = Path.Combine(Path.GetTempPath, msTempGuid.Replace("\", Path.DirectorySeparatorChar))
        If Directory.Exists(sExtracted) Then Directory.Delete(sExtracted, True)
    End Sub

    ''' <summary>A plain-text Outlook e-mail: its class, subject, sender and body as Unicode property streams.</summary>
    Private Function MakeMessage(ByVal sName As String) As String
        Dim sPath = Path.Combine(msFolder, sName)
        Using oRoot = RootStorage.Create(sPath)
            ' The message's property stream: a 32-byte header and no fixed-size properties.
            Using oStream = oRoot.CreateStream("__properties_version1.0")
                oStream.Write(New Byte(31) {}, 0, 32)
            End Using
            For Each oProperty In {({"001A", "IPM.Note"}), ({"0037", "Quarterly figures"}), ({"0C1A", "Ann Smith"}), ({"1000", "Please find the figures & notes attached."})}
                Using oStream = oRoot.CreateStream("__substg1.0_" & oProperty(0) & "001F")
                    Dim aBytes = Encoding.Unicode.GetBytes(oProperty(1))
                    oStream.Write(aBytes, 0, aBytes.Length)
                End Using
            Next
        End Using
        Return sPath
    End Function

    Private Function LoadAsThePreviewDoes(ByVal sFile As String) As MsgReaderKH.MsgReader.MsgReader
        Dim oMsg As New MsgReaderKH.MsgReader.MsgReader
        oMsg.IncludeHeader = True
        oMsg.NoLDAP(True)
        oMsg.TempGuid = msTempGuid
        oMsg.LoadFile(sFile)
        Return oMsg
    End Function

    <Fact>
    Public Sub AMessageBecomesAPageWithItsHeaderAndBody()
        Dim oMsg = LoadAsThePreviewDoes(MakeMessage("figures.msg"))

        Assert.Contains("<html", oMsg.HTMLBody, StringComparison.OrdinalIgnoreCase)
        Assert.Contains("Quarterly figures", oMsg.HTMLBody)
        Assert.Contains("Ann Smith", oMsg.HTMLBody)
        Assert.Contains("Please find the figures &amp; notes attached.", oMsg.HTMLBody)
        ' Extracted under TempGuid in the system temp folder.
        Assert.NotEmpty(Directory.GetFiles(Path.Combine(Path.GetTempPath, msTempGuid.Replace("\", Path.DirectorySeparatorChar)), "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub ATemplateIsReadAsTheMessageItIs()
        Dim sTemplate = Path.ChangeExtension(MakeMessage("figures.msg"), ".oft")
        File.Move(Path.Combine(msFolder, "figures.msg"), sTemplate)

        Assert.Contains("Quarterly figures", LoadAsThePreviewDoes(sTemplate).HTMLBody)
    End Sub

    <Fact>
    Public Sub AMissingMessageIsAnError()
        Assert.Throws(Of FileNotFoundException)(Sub() LoadAsThePreviewDoes(Path.Combine(msFolder, "gone.msg")))
    End Sub

    ''' <summary>One page a size, each filled with one colour, as 8-bit RGB.</summary>
    Private Function MakeTiff(ByVal aPages As (Width As Integer, Height As Integer, Colour As Color)()) As String
        Dim sPath = Path.Combine(msFolder, "scan.tif")
        Using oTiff = Tiff.Open(sPath, "w")
            For Each oPage In aPages
                oTiff.SetField(TiffTag.IMAGEWIDTH, oPage.Width)
                oTiff.SetField(TiffTag.IMAGELENGTH, oPage.Height)
                oTiff.SetField(TiffTag.SAMPLESPERPIXEL, 3)
                oTiff.SetField(TiffTag.BITSPERSAMPLE, 8)
                oTiff.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
                oTiff.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
                oTiff.SetField(TiffTag.ROWSPERSTRIP, oPage.Height)
                oTiff.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
                Dim aRow(oPage.Width * 3 - 1) As Byte
                For i = 0 To oPage.Width - 1
                    aRow(i * 3) = oPage.Colour.R : aRow(i * 3 + 1) = oPage.Colour.G : aRow(i * 3 + 2) = oPage.Colour.B
                Next
                For nRow = 0 To oPage.Height - 1
                    oTiff.WriteScanline(aRow, nRow)
                Next
                oTiff.WriteDirectory()
            Next
        End Using
        Return sPath
    End Function

    <Fact>
    Public Sub EveryTiffPageBecomesANumberedPngOfItsOwnSizeAndColour()
        Dim oReader As New MsgReaderKH.TiffReader.TiffReader
        oReader.FileName = MakeTiff({(40, 30, Color.FromArgb(200, 20, 10)), (25, 50, Color.FromArgb(10, 30, 220))})
        oReader.RenderTo = msFolder
        oReader.Render()

        Assert.Equal(2, oReader.NumberOfPages)
        Using oFirst As New Bitmap(Path.Combine(msFolder, "Page001.png")), oSecond As New Bitmap(Path.Combine(msFolder, "Page002.png"))
            Assert.Equal(New Size(40, 30), oFirst.Size)
            Assert.Equal(New Size(25, 50), oSecond.Size)
            Assert.Equal(Color.FromArgb(255, 200, 20, 10).ToArgb, oFirst.GetPixel(5, 5).ToArgb)
            Assert.Equal(Color.FromArgb(255, 10, 30, 220).ToArgb, oSecond.GetPixel(20, 45).ToArgb)
        End Using
        Assert.False(File.Exists(Path.Combine(msFolder, "Page003.png")))
    End Sub

    <Fact>
    Public Sub AFileThatIsNoTiffHasNoPagesAndRendersNothing()
        Dim oReader As New MsgReaderKH.TiffReader.TiffReader
        oReader.FileName = Path.Combine(msFolder, "scan.tif")
        File.WriteAllText(oReader.FileName, "not a tiff")
        oReader.RenderTo = msFolder
        oReader.Render()

        Assert.Equal(0, oReader.NumberOfPages)
        Assert.Empty(Directory.GetFiles(msFolder, "*.png"))
    End Sub

End Class
