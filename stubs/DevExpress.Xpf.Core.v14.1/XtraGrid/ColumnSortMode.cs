// Stand-in for DevExpress (DevExpress.XtraGrid): how a column's values are sorted.
namespace DevExpress.XtraGrid {
	public enum ColumnSortMode { Default, Value, DisplayText, Custom }
}
