Imports System.IO
Imports KHPreviewControl
Imports Xunit

''' <summary>
''' The rules the preview rests on, through its own helpers: the temp folders it copies into, the
''' names it gives the copies, the search terms it marks, the text it writes into its pages, and
''' the PDF page renderer's settings.
''' </summary>
Public Class PreviewHelperTests

    <Fact>
    Public Sub ACopysNameKeepsOnlySafeCharactersAndItsLength()
        Assert.Equal("Smith _ Co_ Lease _v2_.pdf", Globals.MakeFilePathEvenSafer("Smith & Co, Lease (v2).pdf"))
        Assert.Equal("#1 $Fee@Home.txt", Globals.MakeFilePathEvenSafer("#1 $Fee@Home.txt"))
        Assert.Equal("_____", Globals.MakeFilePathEvenSafer("\/:*?"))
    End Sub

    <Fact>
    Public Sub SearchTextSplitsAtSpacesButKeepsQuotedPhrasesWhole()
        Assert.Equal({"lease", "deed of trust", "signed"}, Globals.SplitSearchStrings("lease  ""deed of trust"" signed").ToArray)
        ' An unmatched quote ends the phrase handling: the rest is split word by word.
        Assert.Equal({"due", "date", "invoice"}, Globals.SplitSearchStrings("due ""date invoice").ToArray)
        Assert.Null(Globals.SplitSearchStrings("   "))
        Assert.Null(Globals.SplitSearchStrings(Nothing))
    End Sub

    <Fact>
    Public Sub TextForAPageHasItsMarkupCharactersAndLineBreaksEncoded()
        Assert.Equal("Smith &#38; Co &#60;Ltd&#62;<br>Fee&#58; £100, paid.", Globals.HTMLEncode("Smith & Co <Ltd>" & vbCrLf & "Fee: £100, paid."))
        Assert.Equal("a<br>b<br>c", Globals.HTMLEncode("a" & vbCr & "b" & vbLf & "c"))
        Assert.Equal("", Globals.HTMLEncode(Nothing))
    End Sub

    <Fact>
    Public Sub EachTempFolderIsNewAndEmptyAndClearingRemovesTheEarlierOnes()
        Dim sFirst = Globals.CreateATempFolder(False)
        Dim sSecond = Globals.CreateATempFolder(False)
        File.WriteAllText(Path.Combine(sFirst, "copy.txt"), "x")

        Assert.NotEqual(sFirst, sSecond)
        Assert.StartsWith(Globals.EvlavelTempFolderPath, sFirst)
        Assert.Matches("[0-9a-f]{32}$", sSecond)
        Assert.Empty(Directory.GetFileSystemEntries(sSecond))

        Dim sThird = Globals.CreateATempFolder(True)
        Assert.False(Directory.Exists(sFirst))
        Assert.False(Directory.Exists(sSecond))
        Assert.True(Directory.Exists(sThird))
        Directory.Delete(sThird)
    End Sub

    <Fact>
    Public Sub AnEarlierCopyIsDeletedEvenWhenReadOnly()
        Dim sFolder = Globals.CreateATempFolder(False)
        Dim sCopy = Path.Combine(sFolder, "old.pdf")
        File.WriteAllText(sCopy, "old")
        File.SetAttributes(sCopy, FileAttributes.ReadOnly)

        Globals.DeleteFileHard(sCopy)
        Globals.DeleteFileHard(sCopy)

        Assert.False(File.Exists(sCopy))
        Directory.Delete(sFolder)
    End Sub

    <Fact>
    Public Sub TheQuickExistenceCheckAnswersForFilesItCanReach()
        Dim sFolder = Globals.CreateATempFolder(False)
        Dim sFile = Path.Combine(sFolder, "doc.txt")
        File.WriteAllText(sFile, "x")
        FastChecks.Timeout = 1000

        Assert.True(FastChecks.FastFileExists(sFile))
        Assert.False(FastChecks.FastFileExists(Path.Combine(sFolder, "missing.txt")))
        File.Delete(sFile)
        Directory.Delete(sFolder)
    End Sub

    <Fact>
    Public Sub ThePageRangeStaysInOrderAndTheSettingsInRange()
        Dim oRenderer As New PDFRendering
        oRenderer.PDFFile = "C:\Docs\a.pdf"
        oRenderer.LastPage = 3
        oRenderer.FirstPage = 5
        Assert.Equal(5, oRenderer.LastPage)
        oRenderer.LastPage = 2
        Assert.Equal(2, oRenderer.FirstPage)
        oRenderer.Resolution = 0
        Assert.Equal(300, oRenderer.Resolution)
        oRenderer.ColourDepth = 7
        Assert.Equal(2, oRenderer.ColourDepth)
        Assert.Equal("C:\Docs", oRenderer.RenderTo)
    End Sub

    <Fact>
    Public Sub WithoutGhostscriptThePdfItselfIsGivenBack()
        ' No Ghostscript is installed here, so the preview shows the PDF as it is.
        Assert.False(RegCode.IsGhostscriptActive)
        Dim oRenderer As New PDFRendering
        oRenderer.PDFFile = "C:\Docs\a.pdf"
        oRenderer.FirstPage = 1
        oRenderer.LastPage = 11

        Assert.Equal("C:\Docs\a.pdf", oRenderer.RenderImages("0f3a"))
    End Sub

End Class
