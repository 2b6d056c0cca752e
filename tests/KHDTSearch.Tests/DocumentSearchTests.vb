Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' The advanced document search over the document indexes, and the preview's conversion.
''' </summary>
Public Class DocumentSearchTests
    Implements IDisposable

    Private ReadOnly msIndex As String = Path.Combine(Path.GetTempPath(), "KHDTSearchTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msIndex)
        File.WriteAllText(Path.Combine(msIndex, "Lease.txt"), "The tenant shall pay rent quarterly.")
        File.WriteAllText(Path.Combine(msIndex, "Deed.htm"), "<p>The tenant holds the <b>lease</b> of the premises.</p>")
        File.WriteAllText(Path.Combine(msIndex, "Memo.txt"), "Call the landlord.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msIndex, True)
    End Sub

    <Fact>
    Public Sub HitsComeBackInTheShapeTheDocumentListReads()
        Dim oSearch As New KHDTSearch.DocumentSearch
        oSearch.AddIndex(msIndex)

        Dim oXml As New XmlDocument
        oXml.LoadXml(oSearch.Search("tenant and lease", 100))

        Dim oItems As XmlNodeList = oXml.SelectNodes("dtSearchResults/Item")
        Assert.Equal(1, oItems.Count)
        Assert.Equal(Path.Combine(msIndex, "Deed.htm"), oItems(0).SelectSingleNode("Filename").InnerText)
        Assert.Equal("Deed", oItems(0).SelectSingleNode("Title").InnerText)
        Assert.False(oSearch.MaxResultsExceeded)
    End Sub

    <Fact>
    Public Sub MoreHitsThanAllowedAreCutAndFlagged()
        Dim oSearch As New KHDTSearch.DocumentSearch
        oSearch.AddIndex(msIndex)

        Dim oXml As New XmlDocument
        oXml.LoadXml(oSearch.Search("tenant", 1))

        Assert.Equal(1, oXml.SelectNodes("dtSearchResults/Item").Count)
        Assert.True(oSearch.MaxResultsExceeded)
        Assert.Equal(String.Empty, oSearch.Search("nothing*here", 10))
    End Sub

    <Theory>
    <InlineData("lease or landlord", "Deed.htm|Memo.txt")>
    <InlineData("tenant not lease", "Lease.txt")>
    <InlineData("((tenant)) and ((DocumentDisplayName contains(lease)) or (DocumentDisplayName contains(rent)))", "Deed.htm|Lease.txt")>
    Public Sub OrNotAndBracketsChooseTheDocuments(sRequest As String, sFound As String)
        Dim oSearch As New KHDTSearch.DocumentSearch
        oSearch.AddIndex(msIndex)

        Dim oXml As New XmlDocument
        oXml.LoadXml(oSearch.Search(sRequest, 100))

        Dim oNames As New List(Of String)
        For Each oName As XmlNode In oXml.SelectNodes("dtSearchResults/Item/Filename")
            oNames.Add(Path.GetFileName(oName.InnerText))
        Next
        oNames.Sort(StringComparer.Ordinal)
        Assert.Equal(sFound, String.Join("|", oNames))
    End Sub

    <Fact>
    Public Sub TheWordListOffersTheIndexWordsThatMatch()
        Using oList As New KHDTSearch.cWordListBuilder
            Assert.False(oList.OpenIndex(Path.Combine(msIndex, "missing")))
            Assert.True(oList.OpenIndex(msIndex))
            oList.ListMatchingWords("la*", 100)
            Assert.Equal(1, oList.WordCount)
            Assert.Equal("landlord", oList.GetNthWord(0))
        End Using
    End Sub

    <Fact>
    Public Sub AConversionThatCannotReadTheFileReportsItsError()
        Using oConverter As New KHDTSearch.Converter
            oConverter.InputFile = Path.Combine(msIndex, "Lease.txt")
            oConverter.OutputToString = True
            oConverter.OutputFormat = KHDTSearch.Converter.FormatType.HTM
            oConverter.Execute()
            Assert.Equal(0, oConverter.ErrorCount)
            Assert.Contains("The tenant shall pay rent quarterly.", oConverter.OutputString)

            oConverter.InputFile = Path.Combine(msIndex, "Scan.pdf")
            oConverter.Execute()
            Assert.Equal(1, oConverter.ErrorCount)
            Assert.StartsWith("13 ", oConverter.Errors)
        End Using
    End Sub

End Class
