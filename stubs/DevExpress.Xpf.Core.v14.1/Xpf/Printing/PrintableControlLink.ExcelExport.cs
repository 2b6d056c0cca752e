// Stand-in for DevExpress (DevExpress.Xpf.Printing): export of a printed grid to Excel, the view's visible columns and rows as a workbook.
using DevExpress.Xpf.Grid;

namespace DevExpress.Xpf.Printing {
	public partial class PrintableControlLink {
		public void ExportToXls(string filePath) { ((DataViewBase)PrintableControl).Export(filePath, "xls"); }
		public void ExportToXlsx(string filePath) { ((DataViewBase)PrintableControl).Export(filePath, "xlsx"); }
	}
}
