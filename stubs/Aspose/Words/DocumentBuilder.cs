// Stand-in for Aspose.Words.DocumentBuilder (a word-processing engine, not rebuilt): it writes the
// text into the document and keeps the page, font, paragraph and cell settings it is given; no
// layout is made, so a built document cannot be saved.
using System;

namespace Aspose.Words {
	public enum PaperSize { A4 }

	public enum ParagraphAlignment { Left, Center, Right }

	public class PageSetup {
		public PaperSize PaperSize { get; set; }
		public double LeftMargin { get; set; }
		public double RightMargin { get; set; }
		public double TopMargin { get; set; }
		public double BottomMargin { get; set; }
	}

	public class Font {
		public string Name { get; set; }
		public double Size { get; set; }
		public bool Bold { get; set; }
	}

	public class ParagraphFormat {
		public ParagraphAlignment Alignment { get; set; }
	}

	public class DocumentBuilder {
		private readonly Document moDocument;

		public DocumentBuilder(Document doc) {
			if (doc == null) throw new ArgumentNullException("doc");
			moDocument = doc;
			PageSetup = new PageSetup();
			Font = new Font();
			ParagraphFormat = new ParagraphFormat();
		}

		public PageSetup PageSetup { get; private set; }
		public Font Font { get; private set; }
		public ParagraphFormat ParagraphFormat { get; private set; }

		public void Write(string text) { moDocument.BuiltText.Append(text); }

		public void InsertParagraph() { moDocument.BuiltText.Append('\n'); }

		public void StartTable() { }

		public Tables.Cell InsertCell() {
			moDocument.BuiltText.Append('\t');
			return new Tables.Cell();
		}

		public void EndRow() { moDocument.BuiltText.Append('\n'); }

		public void EndTable() { }
	}
}

namespace Aspose.Words.Tables {
	public class Cell {
		public Cell() { CellFormat = new CellFormat(); }
		public CellFormat CellFormat { get; private set; }
	}

	public class CellFormat {
		public double Width { get; set; }
	}
}
