Imports System.IO
Imports System.IO.Packaging
Imports System.Text
Imports Xunit

''' <summary>
''' The document text that the program stores for a document (search and the text column).
''' </summary>
Public Class DocTextTests
    Implements IDisposable

    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "KHDocTextHandlerTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
    End Sub

    ''' <summary>
    ''' A Word document: an address line broken with w:br inside one paragraph, then a second paragraph.
    ''' </summary>
    Private Function WriteLetter() As String
        Dim sFile As String = Path.Combine(msFolder, "Letter.docx")
        Dim sBody As String = "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" &
            "<w:p><w:r><w:t>1 High Street</w:t></w:r><w:r><w:br/><w:t>Dublin</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t>Dear Sir</w:t><w:tab/><w:t>Ref 7</w:t></w:r></w:p></w:body></w:document>"
        Using oPackage As Package = Package.Open(sFile, FileMode.Create)
            Dim oPart As PackagePart = oPackage.CreatePart(New Uri("/word/document.xml", UriKind.Relative), "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml")
            Using oStream As Stream = oPart.GetStream()
                Dim aBytes As Byte() = Encoding.UTF8.GetBytes(sBody)
                oStream.Write(aBytes, 0, aBytes.Length)
            End Using
        End Using
        Return sFile
    End Function

    <Fact>
    Public Sub WordLinesStayOnTheirOwnLinesUnlessJoined()
        Dim sFile As String = WriteLetter()
        Dim sText As String = Nothing

        KHDocTextHandler.DocText.GetDocumentText(sFile, False, sText)
        Assert.Equal("1 High Street" & vbCrLf & "Dublin" & vbCrLf & "Dear Sir" & vbTab & "Ref 7", sText)

        KHDocTextHandler.DocText.GetDocumentText(sFile, True, sText)
        Assert.Equal("1 High Street Dublin" & vbCrLf & "Dear Sir" & vbTab & "Ref 7", sText)
    End Sub

    <Fact>
    Public Sub HtmlGivesItsParagraphsWithEntitiesDecoded()
        Dim sFile As String = Path.Combine(msFolder, "Note.htm")
        File.WriteAllText(sFile, "<html><head><title>x</title></head><body><p>Smith &amp; Co</p><p>Costs:<br>&euro;100</p></body></html>")
        Dim sText As String = Nothing

        KHDocTextHandler.DocText.GetDocumentText(sFile, False, sText)

        Assert.Equal("Smith & Co" & vbCrLf & "Costs:" & vbCrLf & ChrW(&H20AC) & "100", sText)
    End Sub

    <Fact>
    Public Sub AMissingOrUnreadableFileGivesNoText()
        Dim sText As String = "old"
        KHDocTextHandler.DocText.GetDocumentText(Path.Combine(msFolder, "None.docx"), False, sText)
        Assert.Equal(String.Empty, sText)

        Dim sImage As String = Path.Combine(msFolder, "Scan.tif")
        File.WriteAllBytes(sImage, {1, 2, 3})
        sText = "old"
        KHDocTextHandler.DocText.GetDocumentText(sImage, False, sText)
        Assert.Equal(String.Empty, sText)
    End Sub

End Class
