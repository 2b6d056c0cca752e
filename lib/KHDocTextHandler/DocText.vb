Imports System.IO.Packaging
Imports System.Text
Imports System.Xml

''' <summary>
''' Reads the plain text of a stored document, for the diary's document text (searches, previews of
''' the text, the document text column). Word (.docx, .docm, .dotx), rich text, HTML, PDF and plain
''' text files are read; any other file gives no text.
''' </summary>
Public Class DocText

    ''' <summary>
    ''' Puts the text of sFile into sDocumentText (empty when the file cannot be read). With
    ''' bJoinLines each paragraph's own line breaks become spaces; without it every line stays on its
    ''' own line, as a multi-line address in a letter does.
    ''' </summary>
    Public Shared Sub GetDocumentText(ByVal sFile As String, ByVal bJoinLines As Boolean, ByRef sDocumentText As String)
        sDocumentText = String.Empty
        Try
            If String.IsNullOrEmpty(sFile) OrElse Not File.Exists(sFile) Then Exit Sub
            Dim oParagraphs As List(Of String)
            Select Case Path.GetExtension(sFile).ToUpperInvariant()
                Case ".DOCX", ".DOCM", ".DOTX", ".DOTM"
                    oParagraphs = WordParagraphs(sFile)
                Case ".RTF"
                    oParagraphs = HtmlParagraphs(RtfPipe.Rtf.ToHtml(File.ReadAllText(sFile, Encoding.Default)))
                Case ".HTM", ".HTML", ".MHT", ".MHTML"
                    oParagraphs = HtmlParagraphs(File.ReadAllText(sFile))
                Case ".PDF"
                    oParagraphs = PdfParagraphs(sFile)
                Case ".TXT", ".LOG", ".INI", ".CSV", ".XML"
                    oParagraphs = New List(Of String)(File.ReadAllText(sFile).Split({vbCrLf & vbCrLf, vbLf & vbLf}, StringSplitOptions.None))
                Case Else
                    Exit Sub
            End Select
            Dim oText As New StringBuilder
            For Each sParagraph As String In oParagraphs
                Dim sLine As String = sParagraph.Replace(vbCr, String.Empty)
                If bJoinLines Then sLine = sLine.Replace(vbLf, " ")
                sLine = sLine.Trim()
                If sLine.Length = 0 Then Continue For
                If oText.Length > 0 Then oText.Append(vbCrLf)
                oText.Append(sLine.Replace(vbLf, vbCrLf))
            Next
            sDocumentText = oText.ToString()
        Catch
            sDocumentText = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' The paragraphs of word/document.xml: w:t runs, w:tab as a tab, w:br and w:cr as a line break.
    ''' </summary>
    Private Shared Function WordParagraphs(ByVal sFile As String) As List(Of String)
        Dim oResult As New List(Of String)
        Using oPackage As Package = Package.Open(sFile, FileMode.Open, FileAccess.Read)
            Dim oPart As PackagePart = oPackage.GetPart(New Uri("/word/document.xml", UriKind.Relative))
            Dim oXml As New XmlDocument
            oXml.XmlResolver = Nothing
            Using oStream As Stream = oPart.GetStream(FileMode.Open, FileAccess.Read)
                oXml.Load(oStream)
            End Using
            Dim oNs As New XmlNamespaceManager(oXml.NameTable)
            oNs.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
            For Each oPara As XmlElement In oXml.SelectNodes("//w:p", oNs)
                Dim oText As New StringBuilder
                For Each oNode As XmlElement In oPara.SelectNodes(".//w:t|.//w:tab|.//w:br|.//w:cr", oNs)
                    Select Case oNode.LocalName
                        Case "t" : oText.Append(oNode.InnerText)
                        Case "tab" : oText.Append(vbTab)
                        Case Else : oText.Append(vbLf)
                    End Select
                Next
                oResult.Add(oText.ToString())
            Next
        End Using
        Return oResult
    End Function

    Private Shared Function HtmlParagraphs(ByVal sHtml As String) As List(Of String)
        Dim oHtml As New HtmlAgilityPack.HtmlDocument
        oHtml.LoadHtml(sHtml)
        Dim oResult As New List(Of String)
        Dim oBlocks = oHtml.DocumentNode.SelectNodes("//p|//div[not(.//p) and not(.//div)]|//li|//td|//h1|//h2|//h3|//h4|//h5|//h6")
        If oBlocks Is Nothing Then
            oResult.Add(HtmlAgilityPack.HtmlEntity.DeEntitize(oHtml.DocumentNode.InnerText))
        Else
            For Each oBlock In oBlocks
                Dim oBreaks = oBlock.SelectNodes(".//br")
                If oBreaks IsNot Nothing Then
                    For Each oBreak In oBreaks
                        oBreak.ParentNode.ReplaceChild(oHtml.CreateTextNode(vbLf), oBreak)
                    Next
                End If
                oResult.Add(HtmlAgilityPack.HtmlEntity.DeEntitize(oBlock.InnerText))
            Next
        End If
        Return oResult
    End Function

    Private Shared Function PdfParagraphs(ByVal sFile As String) As List(Of String)
        Dim oResult As New List(Of String)
        Using oPdf = UglyToad.PdfPig.PdfDocument.Open(sFile)
            For Each oPage In oPdf.GetPages()
                oResult.Add(UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor.ContentOrderTextExtractor.GetText(oPage))
            Next
        End Using
        Return oResult
    End Function

End Class
