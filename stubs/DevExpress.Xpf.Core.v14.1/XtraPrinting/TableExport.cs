// Stand-in for DevExpress (DevExpress.XtraPrinting): the export engine behind a grid view's and a printable link's
// ExportToXls/ExportToXlsx/ExportToPdf/ExportToRtf. It writes a table (the visible columns' captions, then a line a row)
// as .xlsx (Open XML SDK), .xls (NPOI), .pdf (PdfPig, the standard Helvetica font, the columns fitted to the page width)
// or .rtf (a plain RTF table). Numbers and dates stay numbers and dates in the workbooks; the rest is text.
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using NPOI.HSSF.UserModel;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts;
using UglyToad.PdfPig.Fonts.Encodings;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace DevExpress.XtraPrinting {
	internal static class TableExport {
		/// <summary>Writes the table in the format named ("xlsx", "xls", "pdf" or "rtf"); the paper only counts for PDF and RTF.</summary>
		internal static void Write(string filePath, string format, IList<string> captions, IList<object[]> rows, bool landscape = false, PaperKind paperKind = PaperKind.Letter) {
			switch (format) {
				case "xlsx": WriteXlsx(filePath, captions, rows); break;
				case "xls": WriteXls(filePath, captions, rows); break;
				case "pdf": WritePdf(filePath, captions, rows, PageSize(landscape, paperKind)); break;
				case "rtf": WriteRtf(filePath, captions, rows, landscape, PageSize(landscape, paperKind)); break;
				default: throw new ArgumentException("Unknown export format: " + format, nameof(format));
			}
		}

		/// <summary>The columns by visible index; columns of the same index keep their declared order.</summary>
		internal static List<T> InVisibleOrder<T>(IEnumerable<T> columns, Func<T, int> visibleIndex) { return columns.OrderBy(visibleIndex).ToList(); }

		static bool IsNumber(object value) {
			TypeCode code = value == null ? TypeCode.Empty : Type.GetTypeCode(value.GetType());
			return code >= TypeCode.SByte && code <= TypeCode.Decimal;
		}
		static string Text(object value) { return Convert.ToString(value, CultureInfo.CurrentCulture); }

		/// <summary>The page's width and height in points.</summary>
		static PdfPoint PageSize(bool landscape, PaperKind paperKind) {
			double width = paperKind == PaperKind.B4 ? 250 / 25.4 * 72 : 612, height = paperKind == PaperKind.B4 ? 353 / 25.4 * 72 : 792;
			return landscape ? new PdfPoint(height, width) : new PdfPoint(width, height);
		}

		static void WriteXlsx(string filePath, IList<string> captions, IList<object[]> rows) {
			using (SpreadsheetDocument document = SpreadsheetDocument.Create(filePath, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)) {
				WorkbookPart workbook = document.AddWorkbookPart();
				workbook.Workbook = new Workbook();
				// Cell styles: 0 plain, 1 a date (built-in format 14), 2 a date and time (built-in format 22).
				workbook.AddNewPart<WorkbookStylesPart>().Stylesheet = new Stylesheet(
					new Fonts(new Font()), new Fills(new Fill(new PatternFill { PatternType = PatternValues.None }), new Fill(new PatternFill { PatternType = PatternValues.Gray125 })),
					new Borders(new Border()), new CellFormats(new CellFormat(), new CellFormat { NumberFormatId = 14, ApplyNumberFormat = true }, new CellFormat { NumberFormatId = 22, ApplyNumberFormat = true }));
				var data = new SheetData();
				data.Append(XlsxRow(captions.Cast<object>()));
				foreach (object[] row in rows) data.Append(XlsxRow(row));
				WorksheetPart sheet = workbook.AddNewPart<WorksheetPart>();
				sheet.Worksheet = new Worksheet(data);
				workbook.Workbook.AppendChild(new Sheets(new Sheet { Id = workbook.GetIdOfPart(sheet), SheetId = 1, Name = "Sheet1" }));
			}
		}
		static Row XlsxRow(IEnumerable<object> values) {
			var row = new Row();
			foreach (object value in values) {
				if (IsNumber(value)) row.Append(new Cell { CellValue = new CellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture)) });
				else if (value is DateTime date) row.Append(new Cell { CellValue = new CellValue(date.ToOADate()), StyleIndex = date.TimeOfDay == TimeSpan.Zero ? 1U : 2U });
				else row.Append(new Cell { DataType = CellValues.InlineString, InlineString = new InlineString(new DocumentFormat.OpenXml.Spreadsheet.Text(Text(value))) });
			}
			return row;
		}

		static void WriteXls(string filePath, IList<string> captions, IList<object[]> rows) {
			var workbook = new HSSFWorkbook();
			var sheet = workbook.CreateSheet("Sheet1");
			var dateStyles = new[] { "m/d/yy", "m/d/yy h:mm" }.Select(format => {
				var style = workbook.CreateCellStyle();
				style.DataFormat = HSSFDataFormat.GetBuiltinFormat(format);
				return style;
			}).ToArray();
			var header = sheet.CreateRow(0);
			for (int i = 0; i < captions.Count; i++) header.CreateCell(i).SetCellValue(captions[i]);
			for (int r = 0; r < rows.Count; r++) {
				var row = sheet.CreateRow(r + 1);
				for (int i = 0; i < rows[r].Length; i++) {
					object value = rows[r][i];
					var cell = row.CreateCell(i);
					if (IsNumber(value)) cell.SetCellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture));
					else if (value is DateTime date) { cell.SetCellValue(date); cell.CellStyle = dateStyles[date.TimeOfDay == TimeSpan.Zero ? 0 : 1]; }
					else cell.SetCellValue(Text(value));
				}
			}
			using (FileStream file = File.Create(filePath)) workbook.Write(file);
		}

		/// <summary>The text as the standard Helvetica font can show it: accents dropped, control characters as spaces, other characters it lacks as '?'.</summary>
		static string PdfText(object value) {
			var text = new StringBuilder();
			foreach (char c in Text(value).Normalize(NormalizationForm.FormD)) {
				if (CharUnicodeInfo.GetUnicodeCategory(c) == UnicodeCategory.NonSpacingMark) continue;
				text.Append(char.IsControl(c) ? ' ' : StandardEncoding.Instance.ContainsName(GlyphList.AdobeGlyphList.UnicodeCodePointToName(c)) ? c : '?');
			}
			return text.ToString();
		}

		/// <summary>Pages of rows under the captions in bold, repeated on each page; the columns as wide as their longest text.</summary>
		static void WritePdf(string filePath, IList<string> captions, IList<object[]> rows, PdfPoint pageSize) {
			const double margin = 36;
			var builder = new PdfDocumentBuilder();
			var font = builder.AddStandard14Font(Standard14Font.Helvetica);
			var bold = builder.AddStandard14Font(Standard14Font.HelveticaBold);
			var header = captions.Select(PdfText).ToArray();
			var cells = rows.Select(row => row.Select(PdfText).ToArray()).ToList();
			PdfPageBuilder page = builder.AddPage(pageSize.X, pageSize.Y);
			double Width(string text, PdfDocumentBuilder.AddedFont f) {
				var letters = page.MeasureText(text, 1, new PdfPoint(0, 0), f);
				return letters.Count == 0 ? 0 : letters[letters.Count - 1].EndBaseLine.X;
			}
			var widths = header.Select((caption, i) => Math.Max(Width(caption, bold), cells.Select(row => Width(row[i], font)).DefaultIfEmpty(0).Max())).ToArray();
			// A cell is its text's width and half the font size either side; 8 points, or less where the columns are wider than the page.
			double size = Math.Min(8, (pageSize.X - 2 * margin) / (widths.Sum() + widths.Length)), lineHeight = size * 1.5, y = 0;
			void Line(string[] texts, PdfDocumentBuilder.AddedFont f) {
				double x = margin;
				for (int i = 0; i < texts.Length; i++) {
					page.AddText(texts[i], size, new PdfPoint(x + size / 2, y), f);
					x += (widths[i] + 1) * size;
				}
				y -= lineHeight;
			}
			void Top() {
				y = pageSize.Y - margin - size;
				Line(header, bold);
				page.DrawLine(new PdfPoint(margin, y + lineHeight - size * 0.4), new PdfPoint(pageSize.X - margin, y + lineHeight - size * 0.4), 0.5);
			}
			Top();
			foreach (string[] row in cells) {
				if (y < margin) { page = builder.AddPage(pageSize.X, pageSize.Y); Top(); }
				Line(row, font);
			}
			File.WriteAllBytes(filePath, builder.Build());
		}

		static string RtfText(string text) {
			var rtf = new StringBuilder();
			foreach (char c in text) {
				if (c == '\\' || c == '{' || c == '}') rtf.Append('\\').Append(c);
				else if (c == '\n') rtf.Append("\\line ");
				else if (c == '\r' || c == '\t') rtf.Append(c == '\t' ? " " : "");
				else if (c > 127) rtf.Append("\\u").Append((short)c).Append('?');
				else rtf.Append(c);
			}
			return rtf.ToString();
		}

		/// <summary>One table: the captions' row in bold, repeated on each page, then a row a row; the widths follow the longest text of each column, fitted to the page.</summary>
		static void WriteRtf(string filePath, IList<string> captions, IList<object[]> rows, bool landscape, PdfPoint pageSize) {
			const int margin = 720;
			int pageWidth = (int)(pageSize.X * 20), pageHeight = (int)(pageSize.Y * 20);
			var cells = rows.Select(row => row.Select(Text).ToArray()).ToList();
			var lengths = captions.Select((caption, i) => Math.Max(1, Math.Max(caption.Length, cells.Select(row => row[i].Length).DefaultIfEmpty(0).Max()))).ToArray();
			var rtf = new StringBuilder(@"{\rtf1\ansi\deff0{\fonttbl{\f0\fswiss Arial;}}");
			rtf.Append($@"\paperw{pageWidth}\paperh{pageHeight}\margl{margin}\margr{margin}\margt{margin}\margb{margin}").Append(landscape ? @"\landscape" : "").Append(@"\fs16").AppendLine();
			void Row(IEnumerable<string> texts, bool isHeader) {
				rtf.Append(@"\trowd\trgaph60").Append(isHeader ? @"\trhdr" : "");
				int right = 0;
				for (int i = 0; i < lengths.Length; i++) {
					right += (int)((double)(pageWidth - 2 * margin) * lengths[i] / lengths.Sum());
					rtf.Append(@"\clbrdrb\brdrs\brdrw10\cellx").Append(right);
				}
				rtf.AppendLine();
				foreach (string text in texts) rtf.Append(@"\pard\intbl").Append(isHeader ? @"\b " : " ").Append(RtfText(text)).Append(isHeader ? @"\b0\cell" : @"\cell").AppendLine();
				rtf.AppendLine(@"\row");
			}
			Row(captions, true);
			foreach (string[] row in cells) Row(row, false);
			rtf.Append(@"\pard}");
			File.WriteAllText(filePath, rtf.ToString(), System.Text.Encoding.ASCII);
		}
	}
}
