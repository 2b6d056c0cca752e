// Stand-in for the Office applications (no document engine): saving in another format than the one
// a file has. Word's SaveAs writes a .docx of the document's paragraphs (DocumentFormat.OpenXml) or
// plain text; Excel's writes an .xlsx of a text (.csv) file's cells. The paragraphs are those of the
// content held: a new document's text, an opened text file's lines, a .docx's paragraphs, or the
// blocks of an RTF (through RtfPipe) or HTML file (HtmlAgilityPack). Other content (a binary .doc or
// .xls, an .odt, ...) cannot be read here, and such a save refuses.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using HtmlAgilityPack;
using Microsoft.VisualBasic.FileIO;
using S = DocumentFormat.OpenXml.Spreadsheet;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Microsoft.Office.Interop
{
    internal static class OfficeFormats
    {
        internal const string Docx = "docx";
        internal const string Text = "text";
        internal const string Xlsx = "xlsx";
        private const string Rtf = "rtf";
        private const string Html = "html";
        private static readonly string[] Blocks = { "p", "li", "td", "th", "h1", "h2", "h3", "h4", "h5", "h6", "pre" };

        /// <summary>The file's content in format; null when no format is asked or the file already has it.</summary>
        internal static byte[] Write(OfficeFile file, string format)
        {
            string held = HeldFormat(file.Content);
            if (format == null || format == held)
                return null;
            if (format == Xlsx)
                return WriteXlsx(Cells(file, held), file.FullName);
            List<string> paragraphs = Paragraphs(file, held);
            return format == Docx ? WriteDocx(paragraphs) : Encoding.UTF8.GetBytes(string.Join("\r\n", paragraphs));
        }

        /// <summary>Docx, Xlsx, Rtf, Html or Text; null for content the stand-in cannot read.</summary>
        private static string HeldFormat(byte[] content)
        {
            if (content == null)
                return Text;
            if (content.Length > 3 && content[0] == 'P' && content[1] == 'K' && content[2] == 3 && content[3] == 4)
            {
                using (ZipArchive zip = new ZipArchive(new MemoryStream(content), ZipArchiveMode.Read))
                    return zip.GetEntry("word/document.xml") != null ? Docx : zip.GetEntry("xl/workbook.xml") != null ? Xlsx : null;
            }
            bool utf16 = content.Length > 1 && (content[0] == 0xFF && content[1] == 0xFE || content[0] == 0xFE && content[1] == 0xFF);
            if (!utf16 && Array.IndexOf(content, (byte)0, 0, Math.Min(content.Length, 8000)) >= 0)
                return null;
            string text = Decode(content);
            if (text.StartsWith(@"{\rtf", StringComparison.Ordinal))
                return Rtf;
            return Regex.IsMatch(text, @"^\s*<(!doctype\s+html|html)", RegexOptions.IgnoreCase) ? Html : Text;
        }

        private static string Decode(byte[] content)
        {
            using (StreamReader reader = new StreamReader(new MemoryStream(content), Encoding.Default, true))
                return reader.ReadToEnd();
        }

        private static COMException Unreadable(OfficeFile file, string format)
        {
            return new COMException("The content of " + file.FullName + " cannot be read by this stand-in, so it cannot be saved as " + format + ".");
        }

        private static List<string> Lines(string text)
        {
            List<string> lines = Regex.Split(text, "\r\n|\r|\n").ToList();
            if (lines.Count > 0 && lines[lines.Count - 1].Length == 0)
                lines.RemoveAt(lines.Count - 1);
            return lines;
        }

        private static List<string> Paragraphs(OfficeFile file, string held)
        {
            if (file.Content == null)
                return Lines(file.Text);
            switch (held)
            {
                case Text:
                    return Lines(Decode(file.Content));
                case Rtf:
                    return HtmlParagraphs(RtfPipe.Rtf.ToHtml(Decode(file.Content)));
                case Html:
                    return HtmlParagraphs(Decode(file.Content));
                case Docx:
                    using (WordprocessingDocument document = WordprocessingDocument.Open(new MemoryStream(file.Content), false))
                    {
                        return document.MainDocumentPart.Document.Body.Descendants<W.Paragraph>()
                            .Select(p => string.Concat(p.Descendants<W.Text>().Select(t => t.Text))).ToList();
                    }
            }
            throw Unreadable(file, "a document");
        }

        /// <summary>The text of each innermost block (paragraph, list item, cell, heading); the whole body's text where there is none.</summary>
        private static List<string> HtmlParagraphs(string html)
        {
            HtmlDocument document = new HtmlDocument();
            document.LoadHtml(html);
            HtmlNode body = document.DocumentNode.SelectSingleNode("//body") ?? document.DocumentNode;
            List<HtmlNode> blocks = body.Descendants().Where(n => Blocks.Contains(n.Name) && !n.Descendants().Any(d => Blocks.Contains(d.Name))).ToList();
            if (blocks.Count == 0)
                blocks.Add(body);
            return blocks.Select(n => HtmlEntity.DeEntitize(n.InnerText).Trim()).ToList();
        }

        private static byte[] WriteDocx(List<string> paragraphs)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                using (WordprocessingDocument document = WordprocessingDocument.Create(stream, WordprocessingDocumentType.Document))
                {
                    document.AddMainDocumentPart().Document = new W.Document(new W.Body(paragraphs.Select(p =>
                        new W.Paragraph(new W.Run(new W.Text(p) { Space = SpaceProcessingModeValues.Preserve })))));
                }
                return stream.ToArray();
            }
        }

        /// <summary>The rows of a comma-separated text file, as a spreadsheet program reads a .csv.</summary>
        private static List<string[]> Cells(OfficeFile file, string held)
        {
            if (held != Text)
                throw Unreadable(file, "a workbook");
            List<string[]> rows = new List<string[]>();
            using (TextFieldParser parser = new TextFieldParser(new StringReader(file.Content == null ? file.Text : Decode(file.Content))))
            {
                parser.SetDelimiters(",");
                parser.HasFieldsEnclosedInQuotes = true;
                while (!parser.EndOfData)
                    rows.Add(parser.ReadFields());
            }
            return rows;
        }

        /// <summary>One sheet, named after the file as a spreadsheet program names a .csv's; numbers as numbers, the rest as text.</summary>
        private static byte[] WriteXlsx(List<string[]> rows, string fullName)
        {
            string name = Regex.Replace(Path.GetFileNameWithoutExtension(fullName), @"[\[\]:*?/\\]", "");
            name = name.Length == 0 ? "Sheet1" : name.Substring(0, Math.Min(31, name.Length));
            using (MemoryStream stream = new MemoryStream())
            {
                using (SpreadsheetDocument document = SpreadsheetDocument.Create(stream, SpreadsheetDocumentType.Workbook))
                {
                    WorkbookPart book = document.AddWorkbookPart();
                    WorksheetPart sheet = book.AddNewPart<WorksheetPart>();
                    sheet.Worksheet = new S.Worksheet(new S.SheetData(rows.Select(row => new S.Row(row.Select(Cell)))));
                    book.Workbook = new S.Workbook(new S.Sheets(new S.Sheet { Id = book.GetIdOfPart(sheet), SheetId = 1, Name = name }));
                }
                return stream.ToArray();
            }
        }

        private static S.Cell Cell(string value)
        {
            double number;
            if (value.Length == 0)
                return new S.Cell();
            if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                return new S.Cell { CellValue = new S.CellValue(number.ToString("R", CultureInfo.InvariantCulture)) };
            return new S.Cell { DataType = S.CellValues.InlineString, InlineString = new S.InlineString(new S.Text(value)) };
        }
    }
}
