// Stand-in for DevExpress (DevExpress.Xpf.RichEdit): the rich text editor control; it keeps the document it is given.
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.RichEdit {
	public class RichEditControl : Control {
		public static readonly DependencyProperty DocumentSourceProperty = DP.Reg<RichEditControl, object>("DocumentSource");
		public event System.EventHandler ZoomChanged;

		public object DocumentSource { get => GetValue(DocumentSourceProperty); set => SetValue(DocumentSourceProperty, value); }
		public void LoadDocument(string fileName) { DocumentSource = fileName; }
	}
}
