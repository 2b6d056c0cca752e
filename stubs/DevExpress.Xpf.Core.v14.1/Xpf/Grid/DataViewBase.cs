// Stand-in for DevExpress (DevExpress.Xpf.Grid): the views of the grid (table view). They hold their settings and the focused row.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Printing;

namespace DevExpress.Xpf.Grid {
	public abstract partial class DataViewBase : Control, IPrintableControl {
		public static readonly DependencyProperty FocusedRowHandleProperty = DP.TwoWay<DataViewBase, int>("FocusedRowHandle", DataControlBase.InvalidRowHandle,
			(d, e) => ((DataViewBase)d).OnFocusedRowHandleChanged((int)e.NewValue));
		public static readonly DependencyProperty FocusedRowProperty = DP.TwoWay<DataViewBase, object>("FocusedRow");
		public static readonly DependencyProperty FocusedColumnProperty = DP.TwoWay<DataViewBase, ColumnBase>("FocusedColumn");
		public static readonly DependencyProperty AllowEditingProperty = DP.Reg<DataViewBase, bool>("AllowEditing", true);
		public static readonly DependencyProperty ReadOnlyProperty = DP.Reg<DataViewBase, bool>("ReadOnly");
		public static readonly DependencyProperty AllowSortingProperty = DP.Reg<DataViewBase, bool>("AllowSorting", true);
		public static readonly DependencyProperty AllowColumnFilteringProperty = DP.Reg<DataViewBase, bool>("AllowColumnFiltering", true);
		public static readonly DependencyProperty AllowColumnMovingProperty = DP.Reg<DataViewBase, bool>("AllowColumnMoving", true);
		public static readonly DependencyProperty AllowFilterEditorProperty = DP.Reg<DataViewBase, bool>("AllowFilterEditor", true);
		public static readonly DependencyProperty AllowPerPixelScrollingProperty = DP.Reg<DataViewBase, bool>("AllowPerPixelScrolling");
		public static readonly DependencyProperty AllowScrollAnimationProperty = DP.Reg<DataViewBase, bool>("AllowScrollAnimation");
		public static readonly DependencyProperty AllowConditionalFormattingMenuProperty = DP.Reg<DataViewBase, bool>("AllowConditionalFormattingMenu");
		public static readonly DependencyProperty EnableConditionalFormattingProperty = DP.Reg<DataViewBase, bool>("EnableConditionalFormatting", true);
		public static readonly DependencyProperty IsColumnMenuEnabledProperty = DP.Reg<DataViewBase, bool>("IsColumnMenuEnabled", true);
		public static readonly DependencyProperty ShowColumnHeadersProperty = DP.Reg<DataViewBase, bool>("ShowColumnHeaders", true);
		public static readonly DependencyProperty ShowTotalSummaryProperty = DP.Reg<DataViewBase, bool>("ShowTotalSummary");
		public static readonly DependencyProperty ShowFixedTotalSummaryProperty = DP.Reg<DataViewBase, bool>("ShowFixedTotalSummary");
		public static readonly DependencyProperty ShowFilterPanelModeProperty = DP.Reg<DataViewBase, ShowFilterPanelMode>("ShowFilterPanelMode");
		public static readonly DependencyProperty ShowSearchPanelModeProperty = DP.Reg<DataViewBase, ShowSearchPanelMode>("ShowSearchPanelMode");
		public static readonly DependencyProperty ShowSearchPanelCloseButtonProperty = DP.Reg<DataViewBase, bool>("ShowSearchPanelCloseButton", true);
		public static readonly DependencyProperty ShowSearchPanelFindButtonProperty = DP.Reg<DataViewBase, bool>("ShowSearchPanelFindButton");
		public static readonly DependencyProperty ShowSearchPanelNavigationButtonsProperty = DP.Reg<DataViewBase, bool>("ShowSearchPanelNavigationButtons");
		public static readonly DependencyProperty SearchColumnsProperty = DP.Reg<DataViewBase, string>("SearchColumns");
		public static readonly DependencyProperty SearchStringProperty = DP.TwoWay<DataViewBase, string>("SearchString");
		public static readonly DependencyProperty SearchPanelFindModeProperty = DP.Reg<DataViewBase, SearchPanelFindMode>("SearchPanelFindMode");
		public static readonly DependencyProperty SearchStartedModeProperty = DP.Reg<DataViewBase, SearchStartedMode>("SearchStartedMode");
		public static readonly DependencyProperty NavigationStyleProperty = DP.Reg<DataViewBase, GridViewNavigationStyle>("NavigationStyle");
		public static readonly DependencyProperty NavigationProperty = DP.Reg<DataViewBase, bool>("Navigation");
		public static readonly DependencyProperty EditorShowModeProperty = DP.Reg<DataViewBase, EditorShowMode>("EditorShowMode");
		public static readonly DependencyProperty EnableImmediatePostingProperty = DP.Reg<DataViewBase, bool>("EnableImmediatePosting");
		public static readonly DependencyProperty FadeSelectionOnLostFocusProperty = DP.Reg<DataViewBase, bool>("FadeSelectionOnLostFocus", true);
		public static readonly DependencyProperty ClearSelectionOnClickEmptyAreaProperty = DP.Reg<DataViewBase, bool>("ClearSelectionOnClickEmptyArea");
		public static readonly DependencyProperty HighlightItemOnHoverProperty = DP.Reg<DataViewBase, bool>("HighlightItemOnHover");
		public static readonly DependencyProperty ShowValidationErrorsProperty = DP.Reg<DataViewBase, bool>("ShowValidationErrors");
		public static readonly DependencyProperty ValidationBehaviorProperty = DP.Reg<DataViewBase, GridValidationBehavior>("ValidationBehavior");
		public static readonly DependencyProperty ColumnHeaderStyleProperty = DP.Reg<DataViewBase, Style>("ColumnHeaderStyle");
		public static readonly DependencyProperty DetailHeaderContentProperty = DP.Reg<DataViewBase, object>("DetailHeaderContent");
		public static readonly DependencyProperty IsSortIndicatorDisabledProperty = DP.Reg<DataViewBase, bool>("IsSortIndicatorDisabled");
		public static readonly DependencyProperty TouchRippleProperty = DP.Reg<DataViewBase, bool>("TouchRipple");
		public static readonly DependencyProperty ShowCriteriaInAutoFilterRowProperty = DP.Reg<DataViewBase, bool>("ShowCriteriaInAutoFilterRow");
		public static readonly DependencyProperty ShowFilterButtonModeProperty = DP.Reg<DataViewBase, FilterButtonShowMode>("ShowFilterButtonMode");

		public event FocusedRowHandleChangedEventHandler FocusedRowHandleChanged;
		public event CellValueChangedEventHandler CellValueChanged;
		public event CellValueChangedEventHandler CellValueChanging;
		public event CellValueChangedEventHandler CellEditEnded;
		public event ColumnHeaderClickEventHandler ColumnHeaderClick;
		public event RowDoubleClickEventHandler RowDoubleClick;
		public event RowDoubleClickEventHandler DoubleClick;
		public event GridMenuEventHandler ShowGridMenu;
		public event FilterPopupEventHandler ShowFilterPopup;

		public DataControlBase DataControl { get; internal set; }

		public int FocusedRowHandle { get => (int)GetValue(FocusedRowHandleProperty); set => SetValue(FocusedRowHandleProperty, value); }
		public object FocusedRow { get => GetValue(FocusedRowProperty); set => SetValue(FocusedRowProperty, value); }
		public ColumnBase FocusedColumn { get => (ColumnBase)GetValue(FocusedColumnProperty); set => SetValue(FocusedColumnProperty, value); }
		public RowData FocusedRowData => new RowData(DataControl?.GetRow(FocusedRowHandle), FocusedRowHandle);
		public bool AllowEditing { get => (bool)GetValue(AllowEditingProperty); set => SetValue(AllowEditingProperty, value); }
		public bool ReadOnly { get => (bool)GetValue(ReadOnlyProperty); set => SetValue(ReadOnlyProperty, value); }
		public bool AllowSorting { get => (bool)GetValue(AllowSortingProperty); set => SetValue(AllowSortingProperty, value); }
		public bool AllowColumnFiltering { get => (bool)GetValue(AllowColumnFilteringProperty); set => SetValue(AllowColumnFilteringProperty, value); }
		public bool AllowColumnMoving { get => (bool)GetValue(AllowColumnMovingProperty); set => SetValue(AllowColumnMovingProperty, value); }
		public bool AllowFilterEditor { get => (bool)GetValue(AllowFilterEditorProperty); set => SetValue(AllowFilterEditorProperty, value); }
		public bool AllowPerPixelScrolling { get => (bool)GetValue(AllowPerPixelScrollingProperty); set => SetValue(AllowPerPixelScrollingProperty, value); }
		public bool AllowScrollAnimation { get => (bool)GetValue(AllowScrollAnimationProperty); set => SetValue(AllowScrollAnimationProperty, value); }
		public bool AllowConditionalFormattingMenu { get => (bool)GetValue(AllowConditionalFormattingMenuProperty); set => SetValue(AllowConditionalFormattingMenuProperty, value); }
		public bool EnableConditionalFormatting { get => (bool)GetValue(EnableConditionalFormattingProperty); set => SetValue(EnableConditionalFormattingProperty, value); }
		public bool IsColumnMenuEnabled { get => (bool)GetValue(IsColumnMenuEnabledProperty); set => SetValue(IsColumnMenuEnabledProperty, value); }
		public bool ShowColumnHeaders { get => (bool)GetValue(ShowColumnHeadersProperty); set => SetValue(ShowColumnHeadersProperty, value); }
		public bool ShowTotalSummary { get => (bool)GetValue(ShowTotalSummaryProperty); set => SetValue(ShowTotalSummaryProperty, value); }
		public bool ShowFixedTotalSummary { get => (bool)GetValue(ShowFixedTotalSummaryProperty); set => SetValue(ShowFixedTotalSummaryProperty, value); }
		public ShowFilterPanelMode ShowFilterPanelMode { get => (ShowFilterPanelMode)GetValue(ShowFilterPanelModeProperty); set => SetValue(ShowFilterPanelModeProperty, value); }
		public ShowSearchPanelMode ShowSearchPanelMode { get => (ShowSearchPanelMode)GetValue(ShowSearchPanelModeProperty); set => SetValue(ShowSearchPanelModeProperty, value); }
		public bool ShowSearchPanelCloseButton { get => (bool)GetValue(ShowSearchPanelCloseButtonProperty); set => SetValue(ShowSearchPanelCloseButtonProperty, value); }
		public bool ShowSearchPanelFindButton { get => (bool)GetValue(ShowSearchPanelFindButtonProperty); set => SetValue(ShowSearchPanelFindButtonProperty, value); }
		public bool ShowSearchPanelNavigationButtons { get => (bool)GetValue(ShowSearchPanelNavigationButtonsProperty); set => SetValue(ShowSearchPanelNavigationButtonsProperty, value); }
		public string SearchColumns { get => (string)GetValue(SearchColumnsProperty); set => SetValue(SearchColumnsProperty, value); }
		public string SearchString { get => (string)GetValue(SearchStringProperty); set => SetValue(SearchStringProperty, value); }
		public SearchPanelFindMode SearchPanelFindMode { get => (SearchPanelFindMode)GetValue(SearchPanelFindModeProperty); set => SetValue(SearchPanelFindModeProperty, value); }
		public SearchStartedMode SearchStartedMode { get => (SearchStartedMode)GetValue(SearchStartedModeProperty); set => SetValue(SearchStartedModeProperty, value); }
		public GridViewNavigationStyle NavigationStyle { get => (GridViewNavigationStyle)GetValue(NavigationStyleProperty); set => SetValue(NavigationStyleProperty, value); }
		public bool Navigation { get => (bool)GetValue(NavigationProperty); set => SetValue(NavigationProperty, value); }
		public EditorShowMode EditorShowMode { get => (EditorShowMode)GetValue(EditorShowModeProperty); set => SetValue(EditorShowModeProperty, value); }
		public bool EnableImmediatePosting { get => (bool)GetValue(EnableImmediatePostingProperty); set => SetValue(EnableImmediatePostingProperty, value); }
		public bool FadeSelectionOnLostFocus { get => (bool)GetValue(FadeSelectionOnLostFocusProperty); set => SetValue(FadeSelectionOnLostFocusProperty, value); }
		public bool ClearSelectionOnClickEmptyArea { get => (bool)GetValue(ClearSelectionOnClickEmptyAreaProperty); set => SetValue(ClearSelectionOnClickEmptyAreaProperty, value); }
		public bool HighlightItemOnHover { get => (bool)GetValue(HighlightItemOnHoverProperty); set => SetValue(HighlightItemOnHoverProperty, value); }
		public bool ShowValidationErrors { get => (bool)GetValue(ShowValidationErrorsProperty); set => SetValue(ShowValidationErrorsProperty, value); }
		public GridValidationBehavior ValidationBehavior { get => (GridValidationBehavior)GetValue(ValidationBehaviorProperty); set => SetValue(ValidationBehaviorProperty, value); }
		public Style ColumnHeaderStyle { get => (Style)GetValue(ColumnHeaderStyleProperty); set => SetValue(ColumnHeaderStyleProperty, value); }
		public object DetailHeaderContent { get => GetValue(DetailHeaderContentProperty); set => SetValue(DetailHeaderContentProperty, value); }
		public bool IsSortIndicatorDisabled { get => (bool)GetValue(IsSortIndicatorDisabledProperty); set => SetValue(IsSortIndicatorDisabledProperty, value); }
		public bool TouchRipple { get => (bool)GetValue(TouchRippleProperty); set => SetValue(TouchRippleProperty, value); }
		public bool ShowCriteriaInAutoFilterRow { get => (bool)GetValue(ShowCriteriaInAutoFilterRowProperty); set => SetValue(ShowCriteriaInAutoFilterRowProperty, value); }
		public FilterButtonShowMode ShowFilterButtonMode { get => (FilterButtonShowMode)GetValue(ShowFilterButtonModeProperty); set => SetValue(ShowFilterButtonModeProperty, value); }

		/// <summary>The menu items added to a row cell's context menu (bar items and menu entries).</summary>
		public ObservableCollection<object> RowCellMenuCustomizations { get; } = new ObservableCollection<object>();
		public ObservableCollection<object> ColumnMenuCustomizations { get; } = new ObservableCollection<object>();

		protected virtual void OnFocusedRowHandleChanged(int rowHandle) {
			FocusedRow = DataControl?.GetRow(rowHandle);
			FocusedRowHandleChanged?.Invoke(this, new FocusedRowHandleChangedEventArgs(new RowData(FocusedRow, rowHandle)));
		}

		public bool IsRowSelected(int rowHandle) {
			object row = DataControl?.GetRow(rowHandle);
			return row != null && DataControl.SelectedItems.Contains(row);
		}
		public void MoveFirstRow() { FocusedRowHandle = 0; }
		public void MoveLastRow() { if (DataControl != null) FocusedRowHandle = DataControl.VisibleRowCount - 1; }
		public void MoveNextRow() { if (DataControl != null && DataControl.IsValidRowHandle(FocusedRowHandle + 1)) FocusedRowHandle++; }
		public void MovePrevRow() { if (FocusedRowHandle > 0) FocusedRowHandle--; }
		public void MoveNextCell() { }
		public void MovePrevCell() { }
		public void ShowEditor() { }
		public void HideEditor() { }
		public void CloseEditor() { }
		public void PostEditor() { }
		public bool CommitEditing() { return true; }
		public void ScrollIntoView(int rowHandle) { }
		public void BestFitColumns() { }
		public int GetRowHandleByMouseEventArgs(MouseEventArgs e) { return FocusedRowHandle; }

		/// <summary>The visible columns' captions, in their order, and each row's cells under them.</summary>
		void GetTable(out System.Collections.Generic.List<string> captions, out System.Collections.Generic.List<object[]> rows) {
			var columns = new System.Collections.Generic.List<ColumnBase>();
			foreach (ColumnBase column in DataControl.AllColumns) if (column.Visible) columns.Add(column);
			columns = DevExpress.XtraPrinting.TableExport.InVisibleOrder(columns, c => c.VisibleIndex);
			captions = columns.ConvertAll(c => System.Convert.ToString(c.HeaderCaption));
			rows = new System.Collections.Generic.List<object[]>();
			for (int rowHandle = 0; rowHandle < DataControl.VisibleRowCount; rowHandle++)
				rows.Add(columns.ConvertAll(c => DataControl.GetCellValue(rowHandle, c)).ToArray());
		}
		/// <summary>Writes the rows as text: a line of the visible columns' captions, then a line a row, tab-separated.</summary>
		public void ExportToText(string filePath) {
			if (DataControl == null) return;
			GetTable(out var captions, out var rows);
			var text = new System.Text.StringBuilder();
			text.AppendLine(string.Join("\t", captions));
			foreach (object[] row in rows) text.AppendLine(string.Join("\t", System.Array.ConvertAll<object, string>(row, System.Convert.ToString)));
			System.IO.File.WriteAllText(filePath, text.ToString());
		}
		/// <summary>Writes the visible columns and rows as a workbook, PDF or RTF table (XtraPrinting.TableExport); the link passes its paper.</summary>
		internal void Export(string filePath, string format, bool landscape = false, System.Drawing.Printing.PaperKind paperKind = System.Drawing.Printing.PaperKind.Letter) {
			if (DataControl == null) return;
			GetTable(out var captions, out var rows);
			DevExpress.XtraPrinting.TableExport.Write(filePath, format, captions, rows, landscape, paperKind);
		}
		public void ExportToXls(string filePath) { Export(filePath, "xls"); }
		public void ExportToXlsx(string filePath) { Export(filePath, "xlsx"); }
		public void ExportToXlsx(string filePath, DevExpress.XtraPrinting.XlsxExportOptions options) { ExportToXlsx(filePath); }
		public void ExportToPdf(string filePath) { Export(filePath, "pdf"); }
	}

	public partial class GridViewBase : DataViewBase {
		public static readonly DependencyProperty IsFocusedRowProperty = DP.Att<GridViewBase, bool>("IsFocusedRow");
		public static bool GetIsFocusedRow(DependencyObject element) { return (bool)element.GetValue(IsFocusedRowProperty); }
		public static void SetIsFocusedRow(DependencyObject element, bool value) { element.SetValue(IsFocusedRowProperty, value); }

		public static readonly DependencyProperty ShowGroupPanelProperty = DP.Reg<GridViewBase, bool>("ShowGroupPanel", true);
		public static readonly DependencyProperty AllowGroupingProperty = DP.Reg<GridViewBase, bool>("AllowGrouping", true);
		public static readonly DependencyProperty ShowGroupedColumnsProperty = DP.Reg<GridViewBase, bool>("ShowGroupedColumns");
		public static readonly DependencyProperty GroupRowTemplateProperty = DP.Reg<GridViewBase, ControlTemplate>("GroupRowTemplate");
		public static readonly DependencyProperty GroupValueTemplateProperty = DP.Reg<GridViewBase, DataTemplate>("GroupValueTemplate");

		public bool ShowGroupPanel { get => (bool)GetValue(ShowGroupPanelProperty); set => SetValue(ShowGroupPanelProperty, value); }
		public bool AllowGrouping { get => (bool)GetValue(AllowGroupingProperty); set => SetValue(AllowGroupingProperty, value); }
		public bool ShowGroupedColumns { get => (bool)GetValue(ShowGroupedColumnsProperty); set => SetValue(ShowGroupedColumnsProperty, value); }
		public ControlTemplate GroupRowTemplate { get => (ControlTemplate)GetValue(GroupRowTemplateProperty); set => SetValue(GroupRowTemplateProperty, value); }
		public DataTemplate GroupValueTemplate { get => (DataTemplate)GetValue(GroupValueTemplateProperty); set => SetValue(GroupValueTemplateProperty, value); }

		public GridControl Grid => DataControl as GridControl;

		/// <summary>Adds a row to the items source (a binding list, such as a DataView) and focuses it.</summary>
		public void AddNewRow() {
			if (DataControl?.DataRows is System.ComponentModel.IBindingList list) {
				object row = list.AddNew();
				if (row is System.ComponentModel.IEditableObject editable) editable.EndEdit();
				FocusedRowHandle = list.IndexOf(row);
			}
		}
		/// <summary>Removes a row from the items source.</summary>
		public void DeleteRow(int rowHandle) {
			if (DataControl != null && DataControl.IsValidRowHandle(rowHandle)) DataControl.DataRows.RemoveAt(rowHandle);
		}
	}
}
