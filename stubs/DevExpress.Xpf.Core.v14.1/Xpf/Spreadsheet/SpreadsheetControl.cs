// Stand-in for DevExpress (DevExpress.Xpf.Spreadsheet): the spreadsheet control; it keeps the document it is given.
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.Spreadsheet {
	public class SpreadsheetControl : Control {
		public static readonly DependencyProperty DocumentSourceProperty = DP.Reg<SpreadsheetControl, object>("DocumentSource");
		public object DocumentSource { get => GetValue(DocumentSourceProperty); set => SetValue(DocumentSourceProperty, value); }
		public void LoadDocument(string fileName) { DocumentSource = fileName; }
	}
}
