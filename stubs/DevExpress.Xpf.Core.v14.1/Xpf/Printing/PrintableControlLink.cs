// Stand-in for DevExpress (DevExpress.Xpf.Printing): the link that prints or exports a printable control (a grid view).
// CreateDocument keeps the page settings; exporting to PDF or RTF writes the view's visible columns and rows as a table
// on the link's paper (XtraPrinting.TableExport).
using System.Drawing.Printing;
using DevExpress.Xpf.Grid;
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
		public void ExportToPdf(string filePath) { ((DataViewBase)PrintableControl).Export(filePath, "pdf", Landscape, PaperKind); }
		public void ExportToRtf(string filePath) { ((DataViewBase)PrintableControl).Export(filePath, "rtf", Landscape, PaperKind); }
	}
}
