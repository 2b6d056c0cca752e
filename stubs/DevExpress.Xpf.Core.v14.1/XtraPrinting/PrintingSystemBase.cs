// Stand-in for DevExpress (DevExpress.XtraPrinting): the printing system of a link and the settings of its document.
namespace DevExpress.XtraPrinting {
	public class PrintingSystemBase {
		public Document Document { get; } = new Document();
	}

	public class Document {
		public int AutoFitToPagesWidth { get; set; }
	}
}
