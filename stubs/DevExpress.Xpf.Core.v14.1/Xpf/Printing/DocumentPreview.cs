// Stand-in for DevExpress (DevExpress.Xpf.Printing): the print preview control; with no renderer it shows nothing,
// and holds the document source it is given (024's task and cheque exports make one before exporting).
using System.Windows.Controls;

namespace DevExpress.Xpf.Printing {
	public class DocumentPreview : Control {
		public object DocumentSource { get; set; }
	}
}
