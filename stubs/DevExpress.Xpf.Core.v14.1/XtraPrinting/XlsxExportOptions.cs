// Stand-in for DevExpress (DevExpress.XtraPrinting): the options of an export to XLSX.
namespace DevExpress.XtraPrinting {
	public enum XlsxExportMode { SingleFile, SingleFilePageByPage, DifferentFiles }
	public enum TextExportMode { Value, Text }

	public class XlsxExportOptions {
		public XlsxExportMode ExportMode { get; set; }
		public TextExportMode TextExportMode { get; set; }
		public bool ShowGridLines { get; set; }
	}
}
