using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Xml;
using KHDocManager;
using Xunit;

/// <summary>
/// DocManager's routing by extension, its conversion of a Word file (through the Office stand-in)
/// and its document properties, on real .docx and .xlsx packages made here (zip + XML).
/// </summary>
public class DocManagerTests : IDisposable
{
    private const string W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
    private readonly string msFolder = Path.Combine(Path.GetTempPath(), "dmt" + Guid.NewGuid().ToString("N"));
    private readonly string msSource;
    private readonly string msTarget;

    public DocManagerTests()
    {
        msSource = Directory.CreateDirectory(Path.Combine(msFolder, "source")).FullName;
        msTarget = Directory.CreateDirectory(Path.Combine(msFolder, "target")).FullName;
    }

    public void Dispose()
    {
        Directory.Delete(msFolder, true);
    }

    private static string Rels(string sExtra)
    {
        return "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\">"
            + "<Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument\" Target=\"word/document.xml\"/>"
            + "<Relationship Id=\"rId3\" Type=\"http://schemas.openxmlformats.org/package/2006/relationships/metadata/core-properties\" Target=\"docProps/core.xml\"/>"
            + sExtra + "</Relationships>";
    }

    private static string Body(string sParagraphs)
    {
        return "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?><w:document xmlns:w=\"" + W + "\"><w:body>" + sParagraphs + "</w:body></w:document>";
    }

    // A DOCPROPERTY field as Word stores it: begin, instruction, separate, shown text, end.
    private static string Field(string sName, string sShown)
    {
        return "<w:p><w:r><w:fldChar w:fldCharType=\"begin\"/></w:r><w:r><w:instrText xml:space=\"preserve\"> DOCPROPERTY " + sName + " " + sShown + " \\* MERGEFORMAT </w:instrText></w:r>"
            + "<w:r><w:fldChar w:fldCharType=\"separate\"/></w:r><w:r><w:t>" + sShown + "</w:t></w:r><w:r><w:fldChar w:fldCharType=\"end\"/></w:r></w:p>";
    }

    private string MakePackage(string sName, params string[] aEntries)
    {
        string sPath = Path.Combine(msSource, sName);
        using (ZipArchive oZip = ZipFile.Open(sPath, ZipArchiveMode.Create))
        {
            for (int i = 0; i < aEntries.Length; i += 2)
            {
                using (StreamWriter oWriter = new StreamWriter(oZip.CreateEntry(aEntries[i]).Open(), new UTF8Encoding(false)))
                {
                    oWriter.Write(aEntries[i + 1]);
                }
            }
        }
        return sPath;
    }

    // A package as DocManager stamps it: evlavel.xml holds the save time, which the file's write time matches.
    private string MakeStampedPackage(string sName, string sMainPart)
    {
        string sPath = MakePackage(sName, "_rels/.rels", Rels(""), sMainPart, "<x/>", "evlavel.xml", "<evlavel lastevlavelsave=\"20240102030405000\"/>");
        File.SetLastWriteTime(sPath, new DateTime(2024, 1, 2, 3, 4, 5));
        return sPath;
    }

    private static XmlDocument ReadPart(string sPackage, string sEntry)
    {
        using (ZipArchive oZip = ZipFile.OpenRead(sPackage))
        {
            ZipArchiveEntry oEntry = oZip.GetEntry(sEntry);
            if (oEntry == null) return null;
            XmlDocument oDoc = new XmlDocument();
            using (Stream oStream = oEntry.Open()) oDoc.Load(oStream);
            return oDoc;
        }
    }

    private static XmlNamespaceManager Names(XmlDocument oDoc)
    {
        XmlNamespaceManager oNames = new XmlNamespaceManager(oDoc.NameTable);
        oNames.AddNamespace("w", W);
        oNames.AddNamespace("r", "http://schemas.openxmlformats.org/package/2006/relationships");
        oNames.AddNamespace("x", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties");
        oNames.AddNamespace("vt", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes");
        return oNames;
    }

    [Theory]
    [InlineData("report.pdf", "of type \"PDF\"")]
    [InlineData("README", "contains no extension")]
    public void ConvertDocumentHasNoConverterForOtherTypes(string sName, string sSays)
    {
        DocManagerResult oResult = DocManager.ConvertDocument(Path.Combine(msSource, sName), msTarget);

        Assert.Equal(DocManagerResult.ExceptionCode.NoConverterForThisType, oResult.DocManagerExceptionCode);
        Assert.NotNull(oResult.DocManagerException);
        Assert.Equal(DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo, oResult.DocManagerAdditionalOutputCode);
        Assert.Contains(sSays, oResult.DocManagerAdditionalOutput);
        Assert.Empty(Directory.GetFileSystemEntries(msTarget));
    }

    [Fact]
    public void ConvertDocumentSendsWordFilesToTheDocxConverterAndSpreadsheetsToTheXlsxConverter()
    {
        // Both are stamped, so each converter only copies them to the target and says where.
        string sDocx = MakeStampedPackage("letter.docx", "word/document.xml");
        string sXlsx = MakeStampedPackage("sheet.xlsx", "xl/workbook.xml");

        DocManagerResult oDocx = DocManager.ConvertDocument(sDocx, msTarget);
        DocManagerResult oXlsx = DocManager.ConvertDocument(sXlsx, msTarget);

        Assert.Null(oDocx.DocManagerException);
        Assert.Equal(DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation, oDocx.DocManagerAdditionalOutputCode);
        Assert.Equal(Path.Combine(msTarget, "letter.docx"), oDocx.Output);
        Assert.Null(oXlsx.DocManagerException);
        Assert.Equal(DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation, oXlsx.DocManagerAdditionalOutputCode);
        Assert.Equal(Path.Combine(msTarget, "sheet.xlsx"), oXlsx.Output);
        Assert.Equal(new DateTime(2024, 1, 2, 3, 4, 5), File.GetLastWriteTime(Path.Combine(msTarget, "letter.docx")));
        Assert.Equal(new DateTime(2024, 1, 2, 3, 4, 5), File.GetLastWriteTime(Path.Combine(msTarget, "sheet.xlsx")));
    }

    [Fact]
    public void ConvertDocumentStopsAtAMissingTargetFolderOrAMissingFile()
    {
        string sDocx = MakeStampedPackage("letter.docx", "word/document.xml");

        DocManagerResult oNoFolder = DocManager.ConvertDocument(sDocx, Path.Combine(msFolder, "nowhere"));
        DocManagerResult oNoFile = DocManager.ConvertDocument(Path.Combine(msSource, "gone.docx"), msTarget);

        Assert.Equal(DocManagerResult.ExceptionCode.PathDoesNotExist, oNoFolder.DocManagerExceptionCode);
        Assert.Equal("Check target path", oNoFolder.CurrentAction);
        Assert.Equal(DocManagerResult.ExceptionCode.FileAccessError, oNoFile.DocManagerExceptionCode);
        Assert.Equal("Check original file", oNoFile.CurrentAction);
        Assert.Empty(Directory.GetFileSystemEntries(msTarget));
    }

    [Fact]
    public void ConvertDocumentThroughWordMergesSplitTokensAndStampsTheResult()
    {
        // A merge code that Word has split over two runs with the same properties.
        string sDoc = MakePackage("precedent.doc", "_rels/.rels", Rels(""), "word/document.xml",
            Body("<w:p><w:r><w:t>Dear [CASE</w:t></w:r><w:r><w:t>NAME]</w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>!</w:t></w:r></w:p>"));

        DocManagerResult oResult = DocManager.ConvertDocument(sDoc, msTarget);

        Assert.Null(oResult.DocManagerException);
        string sOutput = Path.Combine(msTarget, "precedent.docx");
        Assert.Equal(sOutput, oResult.Output);
        XmlDocument oBody = ReadPart(sOutput, "word/document.xml");
        XmlNodeList oTexts = oBody.SelectNodes("//w:t", Names(oBody));
        Assert.Equal(2, oTexts.Count);
        Assert.Equal("Dear [CASENAME]", oTexts[0].InnerText);
        XmlDocument oStamp = ReadPart(sOutput, "evlavel.xml");
        Assert.Equal(File.GetLastWriteTime(sOutput).ToString("yyyyMMddHHmmssfff"), oStamp.DocumentElement.GetAttribute("lastevlavelsave"));
        XmlDocument oRels = ReadPart(sOutput, "_rels/.rels");
        Assert.Equal("rId4", ((XmlElement)oRels.SelectSingleNode("r:Relationships/r:Relationship[@Target='evlavel.xml']", Names(oRels))).GetAttribute("Id"));

        // The stamped result is not converted again.
        DocManagerResult oAgain = DocManager.ConvertDocument(sOutput, msTarget);
        Assert.Equal(DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully, oAgain.DocManagerAdditionalOutputCode);
    }

    [Fact]
    public void ConvertDocumentThroughWordWritesATextOrRichTextFileAsADocxOfItsParagraphs()
    {
        string sTxt = Path.Combine(msSource, "letter.txt");
        File.WriteAllText(sTxt, "Dear Sir\r\nYour [CASENAME] file.\r\n");
        string sRtf = Path.Combine(msSource, "memo.rtf");
        File.WriteAllText(sRtf, @"{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\pard Memo to \b staff\b0 .\par Second line\par}");

        foreach (string sName in new[] { "letter", "memo" })
        {
            DocManagerResult oResult = DocManager.ConvertDocument(Path.Combine(msSource, sName + (sName == "letter" ? ".txt" : ".rtf")), msTarget);

            Assert.Null(oResult.DocManagerException);
            Assert.Equal(Path.Combine(msTarget, sName + ".docx"), oResult.Output);
        }
        // Each result is a package whose paragraphs hold the text, not the source bytes under a .docx name.
        foreach (var oCase in new[] { new[] { "letter", "Dear Sir", "Your [CASENAME] file." }, new[] { "memo", "Memo to staff.", "Second line" } })
        {
            XmlDocument oBody = ReadPart(Path.Combine(msTarget, oCase[0] + ".docx"), "word/document.xml");
            XmlNamespaceManager oNames = Names(oBody);
            XmlNodeList oParagraphs = oBody.SelectNodes("//w:p", oNames);
            Assert.Equal(2, oParagraphs.Count);
            for (int i = 0; i < 2; i++)
            {
                StringBuilder oText = new StringBuilder();
                foreach (XmlNode oRun in oParagraphs[i].SelectNodes(".//w:t", oNames)) oText.Append(oRun.InnerText);
                Assert.Equal(oCase[i + 1], oText.ToString());
            }
        }
    }

    [Fact]
    public void SetEvlavelDocumentPropertiesWritesTheFourPropertiesAndTheFieldsThatShowThem()
    {
        string sDocx = MakePackage("generated.docx", "_rels/.rels", Rels(""),
            "docProps/custom.xml", "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?><Properties xmlns=\"http://schemas.openxmlformats.org/officeDocument/2006/custom-properties\" xmlns:vt=\"http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes\">"
                + "<property fmtid=\"{D5CDD505-2E9C-101B-9397-08002B2CF9AE}\" pid=\"2\" name=\"Client\"><vt:lpwstr>Acme</vt:lpwstr></property>"
                + "<property fmtid=\"{D5CDD505-2E9C-101B-9397-08002B2CF9AE}\" pid=\"5\" name=\"EvlavelTrackReference\"><vt:lpwstr>1</vt:lpwstr></property></Properties>",
            "word/document.xml", Body(Field("EvlavelSiteID", "old-site") + Field("EvlavelTrackReference", "1") + Field("EvlavelVersionNumber", "0")
                // A field whose shown result is empty: the separate marker is followed by the end marker.
                + "<w:p><w:r><w:fldChar w:fldCharType=\"begin\"/></w:r><w:r><w:instrText> DOCPROPERTY EvlavelSiteID  \\* MERGEFORMAT </w:instrText></w:r><w:r><w:fldChar w:fldCharType=\"separate\"/></w:r><w:r><w:fldChar w:fldCharType=\"end\"/></w:r></w:p>"));

        DocManagerResult oResult = DocManager.SetEvlavelDocumentProperties(sDocx, "site-7", "4321", "SMI/0001", "2");

        Assert.Null(oResult.DocManagerException);
        XmlDocument oCustom = ReadPart(sDocx, "docProps/custom.xml");
        XmlNamespaceManager oNames = Names(oCustom);
        Assert.Equal("Acme", oCustom.SelectSingleNode("x:Properties/x:property[@name='Client']/vt:lpwstr", oNames).InnerText);
        // The existing property keeps its pid and gets the new value; the new ones are numbered on from the highest pid.
        Assert.Single(oCustom.SelectNodes("x:Properties/x:property[@name='EvlavelTrackReference']", oNames));
        Assert.Equal("4321", oCustom.SelectSingleNode("x:Properties/x:property[@name='EvlavelTrackReference'][@pid='5']/vt:lpwstr", oNames).InnerText);
        Assert.Equal("site-7", oCustom.SelectSingleNode("x:Properties/x:property[@name='EvlavelSiteID'][@pid='6']/vt:lpwstr", oNames).InnerText);
        Assert.Equal("SMI/0001", oCustom.SelectSingleNode("x:Properties/x:property[@name='EvlavelMatterReference'][@pid='7']/vt:lpwstr", oNames).InnerText);
        Assert.Equal("2", oCustom.SelectSingleNode("x:Properties/x:property[@name='EvlavelVersionNumber'][@pid='8']/vt:lpwstr", oNames).InnerText);

        XmlDocument oBody = ReadPart(sDocx, "word/document.xml");
        XmlNamespaceManager oWords = Names(oBody);
        Assert.Equal(" DOCPROPERTY EvlavelSiteID site-7 \\* MERGEFORMAT ", oBody.SelectNodes("//w:instrText", oWords)[0].InnerText);
        Assert.Equal(" DOCPROPERTY EvlavelSiteID site-7 \\* MERGEFORMAT ", oBody.SelectNodes("//w:instrText", oWords)[3].InnerText);
        XmlNodeList oShown = oBody.SelectNodes("//w:t", oWords);
        Assert.Equal(new[] { "site-7", "4321", "2" }, new[] { oShown[0].InnerText, oShown[1].InnerText, oShown[2].InnerText });
    }

    [Fact]
    public void SetEvlavelDocumentPropertiesAddsTheCustomPartAndItsRelationshipWhenThereIsNone()
    {
        string sXlsx = MakePackage("book.xlsx", "_rels/.rels", Rels(""), "xl/workbook.xml", "<workbook/>",
            "[Content_Types].xml", "<Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"><Default Extension=\"xml\" ContentType=\"application/xml\"/></Types>");

        DocManagerResult oResult = DocManager.SetEvlavelDocumentProperties(sXlsx, "site-7", "4321", "SMI/0001", "2");

        Assert.Null(oResult.DocManagerException);
        XmlDocument oCustom = ReadPart(sXlsx, "docProps/custom.xml");
        XmlNamespaceManager oNames = Names(oCustom);
        Assert.Equal("4321", oCustom.SelectSingleNode("x:Properties/x:property[@name='EvlavelTrackReference'][@pid='4']/vt:lpwstr", oNames).InnerText);
        XmlDocument oRels = ReadPart(sXlsx, "_rels/.rels");
        XmlElement oRelationship = (XmlElement)oRels.SelectSingleNode("r:Relationships/r:Relationship[@Target='docProps/custom.xml']", Names(oRels));
        Assert.Equal("rId4", oRelationship.GetAttribute("Id"));
        Assert.Equal("http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties", oRelationship.GetAttribute("Type"));
        XmlDocument oTypes = ReadPart(sXlsx, "[Content_Types].xml");
        Assert.Equal("application/vnd.openxmlformats-officedocument.custom-properties+xml", ((XmlElement)oTypes.DocumentElement.LastChild).GetAttribute("ContentType"));
    }

    [Fact]
    public void SetEvlavelDocumentPropertiesTakesOnlyDocxAndXlsx()
    {
        string sPdf = Path.Combine(msSource, "scan.pdf");
        File.WriteAllText(sPdf, "%PDF-1.4");

        DocManagerResult oResult = DocManager.SetEvlavelDocumentProperties(sPdf, "site-7", "4321", "SMI/0001", "2");

        Assert.Equal(DocManagerResult.ExceptionCode.NoConverterForThisType, oResult.DocManagerExceptionCode);
        Assert.Equal("%PDF-1.4", File.ReadAllText(sPdf));
    }
}
