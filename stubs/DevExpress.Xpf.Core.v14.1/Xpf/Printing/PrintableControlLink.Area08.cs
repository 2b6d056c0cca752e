// Stand-in for DevExpress (DevExpress.Xpf.Printing): export of a printed grid to Excel, which the stand-in refuses (no renderer).
using System;

namespace DevExpress.Xpf.Printing {
	public partial class PrintableControlLink {
		public void ExportToXls(string filePath) { throw new NotSupportedException("The DevExpress stand-in cannot render a document to XLS."); }
		public void ExportToXlsx(string filePath) { throw new NotSupportedException("The DevExpress stand-in cannot render a document to XLSX."); }
	}
}
