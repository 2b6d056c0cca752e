// Stand-in for DevExpress (DevExpress.Xpf.Grid): the grid and tree list controls. They hold their columns, view,
// items source and selection; a row handle is the index of a row in the items source, as in an unsorted, ungrouped grid.
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Data;
using DevExpress.Xpf.Grid.TreeList;

namespace DevExpress.Xpf.Grid {
	public abstract class DataControlBase : Control {
		public const int InvalidRowHandle = int.MinValue + 1;
		public const int AutoFilterRowHandle = int.MinValue + 2;
		public const int NewItemRowHandle = int.MinValue + 3;

		public static readonly DependencyProperty ItemsSourceProperty = DP.Reg<DataControlBase, object>("ItemsSource");
		public static readonly DependencyProperty ViewProperty = DP.Reg<DataControlBase, DataViewBase>("View", null,
			(d, e) => { if (e.NewValue is DataViewBase view) view.DataControl = (DataControlBase)d; });
		public static readonly DependencyProperty SelectedItemProperty = DP.TwoWay<DataControlBase, object>("SelectedItem", null,
			(d, e) => ((DataControlBase)d).SelectedItemChanged?.Invoke(d, new SelectedItemChangedEventArgs(e.OldValue, e.NewValue)));
		public static readonly DependencyProperty CurrentItemProperty = DP.TwoWay<DataControlBase, object>("CurrentItem", null,
			(d, e) => ((DataControlBase)d).CurrentItemChanged?.Invoke(d, new CurrentItemChangedEventArgs(e.OldValue, e.NewValue)));
		public static readonly DependencyProperty CurrentColumnProperty = DP.TwoWay<DataControlBase, ColumnBase>("CurrentColumn");
		public static readonly DependencyProperty SelectionModeProperty = DP.Reg<DataControlBase, MultiSelectMode>("SelectionMode");
		public static readonly DependencyProperty FilterStringProperty = DP.TwoWay<DataControlBase, string>("FilterString", string.Empty,
			(d, e) => ((DataControlBase)d).FilterChanged?.Invoke(d, new RoutedEventArgs()));
		public static readonly DependencyProperty ShowBorderProperty = DP.Reg<DataControlBase, bool>("ShowBorder", true);
		public static readonly DependencyProperty ShowLoadingPanelProperty = DP.Reg<DataControlBase, bool>("ShowLoadingPanel");
		public static readonly DependencyProperty ShowLoadingPanelTextProperty = DP.Reg<DataControlBase, bool>("ShowLoadingPanelText", true);
		public static readonly DependencyProperty ShowColumnHeadersProperty = DP.Reg<DataControlBase, bool>("ShowColumnHeaders", true);
		public static readonly DependencyProperty AutoGenerateColumnsProperty = DP.Reg<DataControlBase, AutoGenerateColumnsMode>("AutoGenerateColumns");
		public static readonly DependencyProperty AutoPopulateColumnsProperty = DP.Reg<DataControlBase, bool>("AutoPopulateColumns");
		public static readonly DependencyProperty EnableSmartColumnsGenerationProperty = DP.Reg<DataControlBase, bool>("EnableSmartColumnsGeneration");
		public static readonly DependencyProperty AllowLiveDataShapingProperty = DP.Reg<DataControlBase, bool>("AllowLiveDataShaping");
		public static readonly DependencyProperty IsSynchronizedWithCurrentItemProperty = DP.Reg<DataControlBase, bool?>("IsSynchronizedWithCurrentItem");
		public static readonly DependencyProperty AllowPerPixelScrollingProperty = DP.Reg<DataControlBase, bool>("AllowPerPixelScrolling");
		public static readonly DependencyProperty RetrieveFieldsAutomaticallyProperty = DP.Reg<DataControlBase, bool>("RetrieveFieldsAutomatically", true);

		public event SelectedItemChangedEventHandler SelectedItemChanged;
		public event CurrentItemChangedEventHandler CurrentItemChanged;
		public event RoutedEventHandler FilterChanged;
		public event GridColumnDataEventHandler CustomUnboundColumnData;

		public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
		public DataViewBase View { get => (DataViewBase)GetValue(ViewProperty); set => SetValue(ViewProperty, value); }
		public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
		public object CurrentItem { get => GetValue(CurrentItemProperty); set => SetValue(CurrentItemProperty, value); }
		public ColumnBase CurrentColumn { get => (ColumnBase)GetValue(CurrentColumnProperty); set => SetValue(CurrentColumnProperty, value); }
		public MultiSelectMode SelectionMode { get => (MultiSelectMode)GetValue(SelectionModeProperty); set => SetValue(SelectionModeProperty, value); }
		public string FilterString { get => (string)GetValue(FilterStringProperty); set => SetValue(FilterStringProperty, value); }
		public bool ShowBorder { get => (bool)GetValue(ShowBorderProperty); set => SetValue(ShowBorderProperty, value); }
		public bool ShowLoadingPanel { get => (bool)GetValue(ShowLoadingPanelProperty); set => SetValue(ShowLoadingPanelProperty, value); }
		public bool ShowLoadingPanelText { get => (bool)GetValue(ShowLoadingPanelTextProperty); set => SetValue(ShowLoadingPanelTextProperty, value); }
		public bool ShowColumnHeaders { get => (bool)GetValue(ShowColumnHeadersProperty); set => SetValue(ShowColumnHeadersProperty, value); }
		public AutoGenerateColumnsMode AutoGenerateColumns { get => (AutoGenerateColumnsMode)GetValue(AutoGenerateColumnsProperty); set => SetValue(AutoGenerateColumnsProperty, value); }
		public bool AutoPopulateColumns { get => (bool)GetValue(AutoPopulateColumnsProperty); set => SetValue(AutoPopulateColumnsProperty, value); }
		public bool EnableSmartColumnsGeneration { get => (bool)GetValue(EnableSmartColumnsGenerationProperty); set => SetValue(EnableSmartColumnsGenerationProperty, value); }
		public bool AllowLiveDataShaping { get => (bool)GetValue(AllowLiveDataShapingProperty); set => SetValue(AllowLiveDataShapingProperty, value); }
		public bool? IsSynchronizedWithCurrentItem { get => (bool?)GetValue(IsSynchronizedWithCurrentItemProperty); set => SetValue(IsSynchronizedWithCurrentItemProperty, value); }
		public bool AllowPerPixelScrolling { get => (bool)GetValue(AllowPerPixelScrollingProperty); set => SetValue(AllowPerPixelScrollingProperty, value); }
		public bool RetrieveFieldsAutomatically { get => (bool)GetValue(RetrieveFieldsAutomaticallyProperty); set => SetValue(RetrieveFieldsAutomaticallyProperty, value); }

		public ObservableCollection<object> SelectedItems { get; } = new ObservableCollection<object>();

		/// <summary>The rows of the items source, in their order.</summary>
		protected internal IList DataRows {
			get {
				object source = ItemsSource;
				if (source is IListSource listSource) source = listSource.GetList();
				if (source is IList list) return list;
				var rows = new ArrayList();
				if (source is IEnumerable enumerable) foreach (object row in enumerable) rows.Add(row);
				return rows;
			}
		}

		public int VisibleRowCount => DataRows.Count;
		public bool IsValidRowHandle(int rowHandle) { return rowHandle >= 0 && rowHandle < DataRows.Count; }
		public int GetRowHandleByListIndex(int listIndex) { return IsValidRowHandle(listIndex) ? listIndex : InvalidRowHandle; }
		public int GetListIndexByRowHandle(int rowHandle) { return IsValidRowHandle(rowHandle) ? rowHandle : -1; }
		public int GetRowVisibleIndexByHandle(int rowHandle) { return GetListIndexByRowHandle(rowHandle); }
		public int GetRowHandleByVisibleIndex(int visibleIndex) { return GetRowHandleByListIndex(visibleIndex); }
		public object GetRow(int rowHandle) { return IsValidRowHandle(rowHandle) ? DataRows[rowHandle] : null; }
		public object GetRowByListIndex(int listIndex) { return GetRow(listIndex); }

		public object GetCellValue(int rowHandle, string fieldName) {
			object row = GetRow(rowHandle);
			if (row == null) return null;
			PropertyDescriptor property = TypeDescriptor.GetProperties(row).Find(fieldName, true);
			return property?.GetValue(row);
		}
		public object GetCellValue(int rowHandle, ColumnBase column) { return GetCellValue(rowHandle, column.FieldName); }
		public object GetListSourceFieldValue(int listSourceRowIndex, string fieldName) { return GetCellValue(listSourceRowIndex, fieldName); }
		public string GetCellDisplayText(int rowHandle, ColumnBase column) { return System.Convert.ToString(GetCellValue(rowHandle, column)); }
		/// <summary>The handle of the first row whose cell in the column holds the value; InvalidRowHandle when none does.</summary>
		public int FindRowByValue(ColumnBase column, object value) {
			for (int rowHandle = 0; rowHandle < VisibleRowCount; rowHandle++) if (Equals(GetCellValue(rowHandle, column), value)) return rowHandle;
			return InvalidRowHandle;
		}

		public void SetCellValue(int rowHandle, string fieldName, object value) {
			object row = GetRow(rowHandle);
			if (row == null) return;
			PropertyDescriptor property = TypeDescriptor.GetProperties(row).Find(fieldName, true);
			property?.SetValue(row, value);
		}
		public void SetCellValue(int rowHandle, ColumnBase column, object value) { SetCellValue(rowHandle, column.FieldName, value); }

		int FocusedHandle => View == null ? InvalidRowHandle : View.FocusedRowHandle;
		public object GetFocusedRow() { return GetRow(FocusedHandle); }
		public object GetFocusedRowCellValue(string fieldName) { return GetCellValue(FocusedHandle, fieldName); }
		public object GetFocusedRowCellValue(ColumnBase column) { return GetCellValue(FocusedHandle, column); }
		public void SetFocusedRowCellValue(string fieldName, object value) { SetCellValue(FocusedHandle, fieldName, value); }
		public void SetFocusedRowCellValue(ColumnBase column, object value) { SetCellValue(FocusedHandle, column, value); }

		public int[] GetSelectedRowHandles() {
			IList rows = DataRows;
			var handles = new System.Collections.Generic.List<int>();
			foreach (object item in SelectedItems) { int index = rows.IndexOf(item); if (index >= 0) handles.Add(index); }
			if (handles.Count == 0 && IsValidRowHandle(FocusedHandle)) handles.Add(FocusedHandle);
			return handles.ToArray();
		}
		public void SelectItem(int rowHandle) {
			object row = GetRow(rowHandle);
			if (row != null && !SelectedItems.Contains(row)) {
				SelectedItems.Add(row);
				OnSelectionChanged(CollectionChangeAction.Add, rowHandle);
			}
		}
		public void UnselectItem(int rowHandle) {
			object row = GetRow(rowHandle);
			if (row != null && SelectedItems.Remove(row)) OnSelectionChanged(CollectionChangeAction.Remove, rowHandle);
		}
		public void SelectAll() { foreach (object row in DataRows) if (!SelectedItems.Contains(row)) SelectedItems.Add(row); OnSelectionChanged(CollectionChangeAction.Refresh, InvalidRowHandle); }
		public void UnselectAll() { SelectedItems.Clear(); OnSelectionChanged(CollectionChangeAction.Refresh, InvalidRowHandle); }

		protected abstract void OnSelectionChanged(CollectionChangeAction action, int rowHandle);

		public void RefreshData() { }
		public void RefreshRow(int rowHandle) { }
		public void BeginDataUpdate() { }
		public void EndDataUpdate() { }
		public void BeginSelection() { }
		public void EndSelection() { }
		public void ClearSorting() { foreach (ColumnBase column in ColumnsCore) column.SortOrder = ColumnSortOrder.None; }

		protected abstract IList ColumnsCore { get; }
		internal IList AllColumns => ColumnsCore;

		/// <summary>Asks the handlers of CustomUnboundColumnData for the value of an unbound cell.</summary>
		protected internal object RaiseCustomUnboundColumnData(ColumnBase column, int listSourceRowIndex) {
			var args = new GridColumnDataEventArgs(this, column, listSourceRowIndex, null, true);
			CustomUnboundColumnData?.Invoke(this, args);
			return args.Value;
		}
	}

	[ContentProperty("Columns")]
	public partial class GridControl : DataControlBase {
		public static readonly DependencyProperty AutoExpandAllGroupsProperty = DP.Reg<GridControl, bool>("AutoExpandAllGroups");

		public event CustomSummaryEventHandler CustomSummary;
		public event GridSelectionChangedEventHandler SelectionChanged;
		public event RoutedEventHandler EndGrouping;

		public GridColumnCollection Columns { get; } = new GridColumnCollection();
		public ObservableCollection<GridSummaryItem> TotalSummary { get; } = new ObservableCollection<GridSummaryItem>();
		public ObservableCollection<GridSummaryItem> GroupSummary { get; } = new ObservableCollection<GridSummaryItem>();
		protected override IList ColumnsCore => Columns;
		protected override void OnSelectionChanged(CollectionChangeAction action, int rowHandle) {
			SelectionChanged?.Invoke(this, new GridSelectionChangedEventArgs(View, action, rowHandle));
		}

		public bool AutoExpandAllGroups { get => (bool)GetValue(AutoExpandAllGroupsProperty); set => SetValue(AutoExpandAllGroupsProperty, value); }

		public void ExpandAllGroups() { }
		public void CollapseAllGroups() { }
		public void GroupBy(string fieldName) { GroupBy(Columns[fieldName]); }
		public void GroupBy(GridColumn column) { if (column != null) { column.GroupIndex = 0; EndGrouping?.Invoke(this, new RoutedEventArgs()); } }
		public void UngroupBy(string fieldName) { GridColumn column = Columns[fieldName]; if (column != null) { column.GroupIndex = -1; EndGrouping?.Invoke(this, new RoutedEventArgs()); } }
		public void SortBy(GridColumn column, ColumnSortOrder sortOrder) { column.SortOrder = sortOrder; }
		public void SortBy(GridColumn column) { column.SortOrder = ColumnSortOrder.Ascending; }
		public void ClearGrouping() { foreach (GridColumn column in Columns) column.GroupIndex = -1; EndGrouping?.Invoke(this, new RoutedEventArgs()); }
	}

	public class GridSummaryItem : FrameworkContentElement {
		public static readonly DependencyProperty FieldNameProperty = DP.Reg<GridSummaryItem, string>("FieldName");
		public static readonly DependencyProperty SummaryTypeProperty = DP.Reg<GridSummaryItem, SummaryItemType>("SummaryType");
		public static readonly DependencyProperty DisplayFormatProperty = DP.Reg<GridSummaryItem, string>("DisplayFormat");
		public static readonly DependencyProperty ShowInColumnProperty = DP.Reg<GridSummaryItem, string>("ShowInColumn");

		public string FieldName { get => (string)GetValue(FieldNameProperty); set => SetValue(FieldNameProperty, value); }
		public SummaryItemType SummaryType { get => (SummaryItemType)GetValue(SummaryTypeProperty); set => SetValue(SummaryTypeProperty, value); }
		public string DisplayFormat { get => (string)GetValue(DisplayFormatProperty); set => SetValue(DisplayFormatProperty, value); }
		public string ShowInColumn { get => (string)GetValue(ShowInColumnProperty); set => SetValue(ShowInColumnProperty, value); }
	}

	[ContentProperty("Columns")]
	public class TreeListControl : DataControlBase {
		public event TreeListSelectionChangedEventHandler SelectionChanged;

		public TreeListColumnCollection Columns { get; } = new TreeListColumnCollection();
		public new TreeListView View { get => (TreeListView)base.View; set => base.View = value; }
		protected override IList ColumnsCore => Columns;
		protected override void OnSelectionChanged(CollectionChangeAction action, int rowHandle) {
			SelectionChanged?.Invoke(this, new TreeListSelectionChangedEventArgs(View?.GetNodeByRowHandle(rowHandle), action));
		}
	}
}
