// Stand-in for DevExpress (DevExpress.Xpf.Printing): the link that prints or exports a printable control (a grid view).
// The stand-in has no document renderer: CreateDocument keeps the page settings, and exporting to PDF or RTF is refused.
using System;
using System.Drawing.Printing;
using DevExpress.XtraPrinting;

namespace DevExpress.Xpf.Printing {
	public interface IPrintableControl {
	}

	public partial class PrintableControlLink {
		public PrintableControlLink(IPrintableControl printableControl) { PrintableControl = printableControl; }
		public IPrintableControl PrintableControl { get; }
		public bool Landscape { get; set; }
		public PaperKind PaperKind { get; set; } = PaperKind.Letter;
		public PrintingSystemBase PrintingSystem { get; } = new PrintingSystemBase();
		public bool DocumentCreated { get; private set; }

		public void CreateDocument() { DocumentCreated = true; }
		public void ExportToPdf(string filePath) { throw new NotSupportedException("The DevExpress stand-in cannot render a document to PDF."); }
		public void ExportToRtf(string filePath) { throw new NotSupportedException("The DevExpress stand-in cannot render a document to RTF."); }
	}
}
