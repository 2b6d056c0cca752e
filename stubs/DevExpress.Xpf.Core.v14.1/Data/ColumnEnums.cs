// Stand-in for DevExpress (DevExpress.Data): the sort order, unbound type and summary type of a data column.
namespace DevExpress.Data {
	public enum ColumnSortOrder { None, Ascending, Descending }
	public enum UnboundColumnType { Bound, Integer, Decimal, DateTime, String, Boolean, Object }
	public enum SummaryItemType { Sum, Min, Max, Count, Average, Custom, None }
	public enum CustomSummaryProcess { Start, Calculate, Finalize }
}
