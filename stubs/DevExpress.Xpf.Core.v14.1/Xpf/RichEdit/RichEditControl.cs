// Stand-in for DevExpress (DevExpress.Xpf.RichEdit): the rich text editor control.
using System.Windows.Controls;

namespace DevExpress.Xpf.RichEdit {
	public class RichEditControl : Control {
	}
}
