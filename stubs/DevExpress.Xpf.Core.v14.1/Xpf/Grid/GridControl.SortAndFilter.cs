// Stand-in for DevExpress (DevExpress.Xpf.Grid): the grid's sort list, group rows and column filters that the
// document pages call. Plain state: the sort list is kept, not applied; with no grouping a group row is its data row.
using System.Collections.ObjectModel;
using System.ComponentModel;
using DevExpress.Data.Filtering;

namespace DevExpress.Xpf.Grid {
	public partial class GridControl {
		public ObservableCollection<GridSortInfo> SortInfo { get; } = new ObservableCollection<GridSortInfo>();

		public void ExpandGroupRow(int rowHandle) { }
		public int GetDataRowHandleByGroupRowHandle(int groupRowHandle) { return groupRowHandle; }

		/// <summary>Drops the column's criterion ([FieldName] ...) from the filter.</summary>
		public void ClearColumnFilter(GridColumn column) {
			if (column == null || string.IsNullOrEmpty(FilterString)) return;
			var parts = new System.Collections.Generic.List<string>(FilterString.Split(new[] { " And " }, System.StringSplitOptions.RemoveEmptyEntries));
			parts.RemoveAll(p => p.TrimStart('(').StartsWith("[" + column.FieldName + "]"));
			FilterString = string.Join(" And ", parts);
		}

		/// <summary>Adds the criterion to the filter with And.</summary>
		public void MergeColumnFilters(CriteriaOperator criteria) {
			string text = CriteriaOperator.ToString(criteria);
			if (string.IsNullOrEmpty(text)) return;
			FilterString = string.IsNullOrEmpty(FilterString) ? text : FilterString + " And " + text;
		}
	}

	public class GridSortInfo {
		public GridSortInfo() { }
		public GridSortInfo(string fieldName, ListSortDirection sortOrder) { FieldName = fieldName; SortOrder = sortOrder; }
		public string FieldName { get; set; }
		public ListSortDirection SortOrder { get; set; }
	}


	/// <summary>A row's visual element.</summary>
	public class GridRow : System.Windows.Controls.ContentControl { }

	/// <summary>The column header's resize thumb.</summary>
	public class GridThumb : System.Windows.Controls.Primitives.Thumb { }
}

namespace DevExpress.Xpf.Core {
	/// <summary>The panel that lays out the column headers.</summary>
	public class StackVisibleIndexPanel : System.Windows.Controls.StackPanel { }
}
