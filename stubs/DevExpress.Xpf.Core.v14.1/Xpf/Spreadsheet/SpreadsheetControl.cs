// Stand-in for DevExpress (DevExpress.Xpf.Spreadsheet): the spreadsheet control.
using System.Windows.Controls;

namespace DevExpress.Xpf.Spreadsheet {
	public class SpreadsheetControl : Control {
	}
}
