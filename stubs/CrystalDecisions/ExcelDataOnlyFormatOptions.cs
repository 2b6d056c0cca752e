// Stand-in for Crystal Reports' Excel data-only export options (CrystalDecisions.Shared; a report
// renderer, not rebuilt): the settings that the report viewer hands to an export.
namespace CrystalDecisions.Shared {
	// The report areas whose objects size the columns.
	public enum AreaSectionKind { Invalid, ReportHeader, PageHeader, GroupHeader, Detail, GroupFooter, PageFooter, ReportFooter, WholeReport }

	public class ExcelDataOnlyFormatOptions : IExportFormatOptions {
		public bool ExportObjectFormatting { get; set; }
		public bool ExportImages { get; set; }
		public bool ExportPageHeaderAndPageFooter { get; set; }
		public bool SimplifyPageHeaders { get; set; }
		public bool MaintainColumnAlignment { get; set; }
		public bool MaintainRelativeObjectPosition { get; set; }
		public bool UseWorksheetFunctionsForSummaries { get; set; }
		public bool ExcelUseConstantColumnWidth { get; set; }
		public double ExcelConstantColumnWidth { get; set; }
		public AreaSectionKind ExcelAreaType { get; set; }
	}
}
