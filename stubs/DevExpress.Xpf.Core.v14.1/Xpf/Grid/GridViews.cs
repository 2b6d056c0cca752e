// Stand-in for DevExpress (DevExpress.Xpf.Grid): members that 024's case diary page calls on the
// grid views and the cell data of a drop target; plain state only.
using System.Collections.Generic;
using System.Windows;

namespace DevExpress.Xpf.Grid {
	public abstract partial class DataViewBase {
		public static readonly DependencyProperty TopRowIndexProperty = DP.Reg<DataViewBase, int>("TopRowIndex");
		/// <summary>The row shown at the top of the view.</summary>
		public int TopRowIndex { get => (int)GetValue(TopRowIndexProperty); set => SetValue(TopRowIndexProperty, value); }
	}

	public partial class GridViewBase {
		public static readonly DependencyProperty VisibleColumnsProperty = DP.Reg<GridViewBase, IList<ColumnBase>>("VisibleColumns");
		/// <summary>The grid's columns that are shown, as last set (the grid sets it when its columns change).</summary>
		public IList<ColumnBase> VisibleColumns { get => (IList<ColumnBase>)GetValue(VisibleColumnsProperty); set => SetValue(VisibleColumnsProperty, value); }
	}

	/// <summary>The data context of an editable cell: the cell data and the row's data object.</summary>
	public class EditGridCellData : GridCellData {
		public object Data => Row;
	}
}
