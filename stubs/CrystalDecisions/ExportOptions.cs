// Stand-in for Crystal Reports' export options (CrystalDecisions.Shared; a report renderer, not rebuilt).
namespace CrystalDecisions.Shared {
	public enum ExportDestinationType { NoDestination, DiskFile }

	public enum ExportFormatType { NoFormat, PortableDocFormat, Excel, ExcelRecord, ExcelWorkbook }

	public interface IExportDestinationOptions { }

	public interface IExportFormatOptions { }

	public class DiskFileDestinationOptions : IExportDestinationOptions {
		public string DiskFileName { get; set; }
	}

	public class PdfRtfWordFormatOptions : IExportFormatOptions { }

	public class ExportOptions {
		public ExportDestinationType ExportDestinationType { get; set; }
		public ExportFormatType ExportFormatType { get; set; }
		public IExportDestinationOptions DestinationOptions { get; set; }
		public IExportFormatOptions FormatOptions { get; set; }
	}
}
