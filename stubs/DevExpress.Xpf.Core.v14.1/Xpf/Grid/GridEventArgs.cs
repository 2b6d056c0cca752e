// Stand-in for DevExpress (DevExpress.Xpf.Grid): the event data and delegates of the grid and its views.
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

namespace DevExpress.Xpf.Grid {
	public delegate void CurrentItemChangedEventHandler(object sender, CurrentItemChangedEventArgs e);
	public delegate void SelectedItemChangedEventHandler(object sender, SelectedItemChangedEventArgs e);
	public delegate void GridSelectionChangedEventHandler(object sender, GridSelectionChangedEventArgs e);
	public delegate void GridColumnDataEventHandler(object sender, GridColumnDataEventArgs e);
	public delegate void CellValueChangedEventHandler(object sender, CellValueChangedEventArgs e);
	public delegate void FocusedRowHandleChangedEventHandler(object sender, FocusedRowHandleChangedEventArgs e);
	public delegate void RowDoubleClickEventHandler(object sender, RowDoubleClickEventArgs e);
	public delegate void ColumnHeaderClickEventHandler(object sender, ColumnHeaderClickEventArgs e);
	public delegate void GridMenuEventHandler(object sender, GridMenuEventArgs e);
	public delegate void FilterPopupEventHandler(object sender, FilterPopupEventArgs e);

	public enum GridMenuType { Column, RowCell, GroupPanel, TotalSummary, FixedTotalSummary }

	/// <summary>The event data of a grid menu about to show: its kind and the items it will show.</summary>
	public class GridMenuEventArgs : RoutedEventArgs {
		public GridMenuEventArgs(GridMenuType menuType, System.Collections.IList items) { MenuType = menuType; Items = items; }
		public GridMenuType MenuType { get; }
		public System.Collections.IList Items { get; }
	}

	/// <summary>The event data of a column's filter popup about to show: the column and the popup's combo box.</summary>
	public class FilterPopupEventArgs : RoutedEventArgs {
		public FilterPopupEventArgs(ColumnBase column, DevExpress.Xpf.Editors.ComboBoxEdit comboBoxEdit) { Column = column; ComboBoxEdit = comboBoxEdit; }
		public ColumnBase Column { get; }
		public DevExpress.Xpf.Editors.ComboBoxEdit ComboBoxEdit { get; }
	}

	public class CurrentItemChangedEventArgs : RoutedEventArgs {
		public CurrentItemChangedEventArgs(object oldItem, object newItem) { OldItem = oldItem; NewItem = newItem; }
		public object OldItem { get; }
		public object NewItem { get; }
	}

	public class SelectedItemChangedEventArgs : RoutedEventArgs {
		public SelectedItemChangedEventArgs(object oldItem, object newItem) { OldItem = oldItem; NewItem = newItem; }
		public object OldItem { get; }
		public object NewItem { get; }
	}

	public class GridSelectionChangedEventArgs : RoutedEventArgs {
		public GridSelectionChangedEventArgs(DataViewBase view, CollectionChangeAction action, int controllerRow) { base.Source = view; Action = action; ControllerRow = controllerRow; }
		public new DataViewBase Source => (DataViewBase)base.Source;
		public CollectionChangeAction Action { get; }
		public int ControllerRow { get; }
	}

	public class GridColumnDataEventArgs : EventArgs {
		readonly DataControlBase grid;
		public GridColumnDataEventArgs(DataControlBase grid, ColumnBase column, int listSourceRowIndex, object value, bool isGetData) {
			this.grid = grid; Column = column; ListSourceRowIndex = listSourceRowIndex; Value = value; IsGetData = isGetData;
		}
		public ColumnBase Column { get; }
		public int ListSourceRowIndex { get; }
		public bool IsGetData { get; }
		public bool IsSetData => !IsGetData;
		public object Value { get; set; }
		public object GetListSourceFieldValue(string fieldName) { return grid.GetListSourceFieldValue(ListSourceRowIndex, fieldName); }
		public object GetListSourceFieldValue(int listSourceRowIndex, string fieldName) { return grid.GetListSourceFieldValue(listSourceRowIndex, fieldName); }
	}

	public class CellValueEventArgs : RoutedEventArgs {
		public CellValueEventArgs(DataViewBase view, object row, int rowHandle, ColumnBase column, object value) {
			base.Source = view; Row = row; RowHandle = rowHandle; Column = column; Value = value;
		}
		public new DataViewBase Source => (DataViewBase)base.Source;
		public object Row { get; }
		public int RowHandle { get; }
		public ColumnBase Column { get; }
		public object Value { get; }
		public GridCellInfo Cell => new GridCellInfo(Column, RowHandle);
	}

	public class GridCellInfo {
		public GridCellInfo(ColumnBase column, int rowHandle) { Column = column; RowHandle = rowHandle; }
		public ColumnBase Column { get; }
		public int RowHandle { get; }
	}

	public class CellValueChangedEventArgs : CellValueEventArgs {
		public CellValueChangedEventArgs(DataViewBase view, object row, int rowHandle, ColumnBase column, object value, object oldValue)
			: base(view, row, rowHandle, column, value) { OldValue = oldValue; }
		public object OldValue { get; }
	}

	public class FocusedRowHandleChangedEventArgs : RoutedEventArgs {
		public FocusedRowHandleChangedEventArgs(RowData rowData) { RowData = rowData; }
		public RowData RowData { get; }
	}

	public class RowDoubleClickEventArgs : RoutedEventArgs {
		public RowDoubleClickEventArgs(DataViewBase view, GridViewHitInfoBase hitInfo, MouseButton changedButton) { base.Source = view; HitInfo = hitInfo; ChangedButton = changedButton; }
		public new DataViewBase Source => (DataViewBase)base.Source;
		public GridViewHitInfoBase HitInfo { get; }
		public MouseButton ChangedButton { get; }
	}

	public class ColumnHeaderClickEventArgs : RoutedEventArgs {
		public ColumnHeaderClickEventArgs(ColumnBase column, bool isShift, bool isCtrl) { Column = column; IsShift = isShift; IsCtrl = isCtrl; AllowSorting = true; }
		public ColumnBase Column { get; }
		public bool IsShift { get; }
		public bool IsCtrl { get; }
		public bool AllowSorting { get; set; }
	}

	/// <summary>What lies under a point of a view: the row handle and column there.</summary>
	public class GridViewHitInfoBase {
		public GridViewHitInfoBase(int rowHandle, ColumnBase column) { RowHandle = rowHandle; Column = column; }
		public int RowHandle { get; }
		public ColumnBase Column { get; }
		public bool InRow => RowHandle != DataControlBase.InvalidRowHandle;
		public bool InRowCell => InRow && Column != null;
	}

	public class TableViewHitInfo : GridViewHitInfoBase {
		public TableViewHitInfo(int rowHandle, ColumnBase column) : base(rowHandle, column) { }
	}

	/// <summary>The data of a row: the row object and its handle.</summary>
	public class RowData : DependencyObject {
		public RowData(object row, int rowHandle) { Row = row; RowHandle = new RowHandle(rowHandle); }
		public object Row { get; }
		public RowHandle RowHandle { get; }
	}

	public class RowHandle {
		public RowHandle(int value) { Value = value; }
		public int Value { get; }
	}
}
