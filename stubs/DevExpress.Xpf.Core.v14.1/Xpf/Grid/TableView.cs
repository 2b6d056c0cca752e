// Stand-in for DevExpress (DevExpress.Xpf.Grid): the table view of the grid, with its format conditions.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.Grid {
	public partial class TableView : GridViewBase {
		public static readonly DependencyProperty AutoWidthProperty = DP.Reg<TableView, bool>("AutoWidth");
		public static readonly DependencyProperty ShowIndicatorProperty = DP.Reg<TableView, bool>("ShowIndicator", true);
		public static readonly DependencyProperty IndicatorWidthProperty = DP.Reg<TableView, double>("IndicatorWidth", 17d);
		public static readonly DependencyProperty ShowHorizontalLinesProperty = DP.Reg<TableView, bool>("ShowHorizontalLines", true);
		public static readonly DependencyProperty ShowVerticalLinesProperty = DP.Reg<TableView, bool>("ShowVerticalLines", true);
		public static readonly DependencyProperty ShowAutoFilterRowProperty = DP.Reg<TableView, bool>("ShowAutoFilterRow");
		public static readonly DependencyProperty ShowFilterRowProperty = DP.Reg<TableView, bool>("ShowFilterRow");
		public static readonly DependencyProperty ShowGroupFootersProperty = DP.Reg<TableView, bool>("ShowGroupFooters");
		public static readonly DependencyProperty ShowBandsPanelProperty = DP.Reg<TableView, bool>("ShowBandsPanel", true);
		public static readonly DependencyProperty ShowBandsInCustomizationFormProperty = DP.Reg<TableView, bool>("ShowBandsInCustomizationForm", true);
		public static readonly DependencyProperty ShowCheckBoxSelectorColumnProperty = DP.Reg<TableView, bool>("ShowCheckBoxSelectorColumn");
		public static readonly DependencyProperty ShowCheckBoxSelectorInColumnHeaderProperty = DP.Reg<TableView, bool>("ShowCheckBoxSelectorInColumnHeader", true);
		public static readonly DependencyProperty RowMinHeightProperty = DP.Reg<TableView, double>("RowMinHeight");
		public static readonly DependencyProperty RowStyleProperty = DP.Reg<TableView, Style>("RowStyle");
		public static readonly DependencyProperty RowDefaultCellStyleProperty = DP.Reg<TableView, Style>("RowDefaultCellStyle");
		public static readonly DependencyProperty CellStyleProperty = DP.Reg<TableView, Style>("CellStyle");
		public static readonly DependencyProperty AllowResizingProperty = DP.Reg<TableView, bool>("AllowResizing", true);
		public static readonly DependencyProperty AllowFixedColumnMenuProperty = DP.Reg<TableView, bool>("AllowFixedColumnMenu");
		public static readonly DependencyProperty AllowFixedColumnsVerticalScrollingProperty = DP.Reg<TableView, bool>("AllowFixedColumnsVerticalScrolling", true);
		public static readonly DependencyProperty AllowMoveColumnToDropAreaProperty = DP.Reg<TableView, bool>("AllowMoveColumnToDropArea", true);
		public static readonly DependencyProperty AllowChangeColumnParentProperty = DP.Reg<TableView, bool>("AllowChangeColumnParent");
		public static readonly DependencyProperty AllowColumnMenuProperty = DP.Reg<TableView, bool>("AllowColumnMenu", true);
		public static readonly DependencyProperty AllowGroupCollapseProperty = DP.Reg<TableView, bool>("AllowGroupCollapse", true);
		public static readonly DependencyProperty AllowGroupExpandCollapseProperty = DP.Reg<TableView, bool>("AllowGroupExpandCollapse", true);
		public static readonly DependencyProperty AllowIndicatorToolTipProperty = DP.Reg<TableView, bool>("AllowIndicatorToolTip", true);
		public static readonly DependencyProperty AutoEllipsisProperty = DP.Reg<TableView, bool>("AutoEllipsis");
		public static readonly DependencyProperty BestFitAllColumnsOnDataChangeProperty = DP.Reg<TableView, bool>("BestFitAllColumnsOnDataChange");
		public static readonly DependencyProperty BestFitModeProperty = DP.Reg<TableView, BestFitMode>("BestFitMode");
		public static readonly DependencyProperty FixedLineWidthProperty = DP.Reg<TableView, double>("FixedLineWidth", 2d);
		public static readonly DependencyProperty UseEvenRowBackgroundProperty = DP.Reg<TableView, bool>("UseEvenRowBackground");
		public static readonly DependencyProperty EnableSelectedRowAppearanceProperty = DP.Reg<TableView, bool>("EnableSelectedRowAppearance", true);
		public static readonly DependencyProperty HorizontalScrollbarVisibilityProperty = DP.Reg<TableView, ScrollBarVisibility>("HorizontalScrollbarVisibility", ScrollBarVisibility.Auto);
		public static readonly DependencyProperty VerticalScrollbarVisibilityProperty = DP.Reg<TableView, ScrollBarVisibility>("VerticalScrollbarVisibility", ScrollBarVisibility.Auto);
		public static readonly DependencyProperty MultipleSelectionTypeProperty = DP.Reg<TableView, TableViewMultipleSelectionType>("MultipleSelectionType");
		public static readonly DependencyProperty TotalSummaryProperty = DP.Reg<TableView, bool>("TotalSummary");
		public static readonly DependencyProperty GroupSummaryProperty = DP.Reg<TableView, bool>("GroupSummary");
		public static readonly DependencyProperty AllowBestFitProperty = DP.Reg<TableView, bool>("AllowBestFit");
		public static readonly DependencyProperty DataRowTemplateProperty = DP.Reg<TableView, DataTemplate>("DataRowTemplate");

		public bool AutoWidth { get => (bool)GetValue(AutoWidthProperty); set => SetValue(AutoWidthProperty, value); }
		public bool ShowIndicator { get => (bool)GetValue(ShowIndicatorProperty); set => SetValue(ShowIndicatorProperty, value); }
		public double IndicatorWidth { get => (double)GetValue(IndicatorWidthProperty); set => SetValue(IndicatorWidthProperty, value); }
		public bool ShowHorizontalLines { get => (bool)GetValue(ShowHorizontalLinesProperty); set => SetValue(ShowHorizontalLinesProperty, value); }
		public bool ShowVerticalLines { get => (bool)GetValue(ShowVerticalLinesProperty); set => SetValue(ShowVerticalLinesProperty, value); }
		public bool ShowAutoFilterRow { get => (bool)GetValue(ShowAutoFilterRowProperty); set => SetValue(ShowAutoFilterRowProperty, value); }
		public bool ShowFilterRow { get => (bool)GetValue(ShowFilterRowProperty); set => SetValue(ShowFilterRowProperty, value); }
		public bool ShowGroupFooters { get => (bool)GetValue(ShowGroupFootersProperty); set => SetValue(ShowGroupFootersProperty, value); }
		public bool ShowBandsPanel { get => (bool)GetValue(ShowBandsPanelProperty); set => SetValue(ShowBandsPanelProperty, value); }
		public bool ShowBandsInCustomizationForm { get => (bool)GetValue(ShowBandsInCustomizationFormProperty); set => SetValue(ShowBandsInCustomizationFormProperty, value); }
		public bool ShowCheckBoxSelectorColumn { get => (bool)GetValue(ShowCheckBoxSelectorColumnProperty); set => SetValue(ShowCheckBoxSelectorColumnProperty, value); }
		public bool ShowCheckBoxSelectorInColumnHeader { get => (bool)GetValue(ShowCheckBoxSelectorInColumnHeaderProperty); set => SetValue(ShowCheckBoxSelectorInColumnHeaderProperty, value); }
		public double RowMinHeight { get => (double)GetValue(RowMinHeightProperty); set => SetValue(RowMinHeightProperty, value); }
		public Style RowStyle { get => (Style)GetValue(RowStyleProperty); set => SetValue(RowStyleProperty, value); }
		public Style RowDefaultCellStyle { get => (Style)GetValue(RowDefaultCellStyleProperty); set => SetValue(RowDefaultCellStyleProperty, value); }
		public Style CellStyle { get => (Style)GetValue(CellStyleProperty); set => SetValue(CellStyleProperty, value); }
		public bool AllowResizing { get => (bool)GetValue(AllowResizingProperty); set => SetValue(AllowResizingProperty, value); }
		public bool AllowFixedColumnMenu { get => (bool)GetValue(AllowFixedColumnMenuProperty); set => SetValue(AllowFixedColumnMenuProperty, value); }
		public bool AllowFixedColumnsVerticalScrolling { get => (bool)GetValue(AllowFixedColumnsVerticalScrollingProperty); set => SetValue(AllowFixedColumnsVerticalScrollingProperty, value); }
		public bool AllowMoveColumnToDropArea { get => (bool)GetValue(AllowMoveColumnToDropAreaProperty); set => SetValue(AllowMoveColumnToDropAreaProperty, value); }
		public bool AllowChangeColumnParent { get => (bool)GetValue(AllowChangeColumnParentProperty); set => SetValue(AllowChangeColumnParentProperty, value); }
		public bool AllowColumnMenu { get => (bool)GetValue(AllowColumnMenuProperty); set => SetValue(AllowColumnMenuProperty, value); }
		public bool AllowGroupCollapse { get => (bool)GetValue(AllowGroupCollapseProperty); set => SetValue(AllowGroupCollapseProperty, value); }
		public bool AllowGroupExpandCollapse { get => (bool)GetValue(AllowGroupExpandCollapseProperty); set => SetValue(AllowGroupExpandCollapseProperty, value); }
		public bool AllowIndicatorToolTip { get => (bool)GetValue(AllowIndicatorToolTipProperty); set => SetValue(AllowIndicatorToolTipProperty, value); }
		public bool AutoEllipsis { get => (bool)GetValue(AutoEllipsisProperty); set => SetValue(AutoEllipsisProperty, value); }
		public bool BestFitAllColumnsOnDataChange { get => (bool)GetValue(BestFitAllColumnsOnDataChangeProperty); set => SetValue(BestFitAllColumnsOnDataChangeProperty, value); }
		public BestFitMode BestFitMode { get => (BestFitMode)GetValue(BestFitModeProperty); set => SetValue(BestFitModeProperty, value); }
		public double FixedLineWidth { get => (double)GetValue(FixedLineWidthProperty); set => SetValue(FixedLineWidthProperty, value); }
		public bool UseEvenRowBackground { get => (bool)GetValue(UseEvenRowBackgroundProperty); set => SetValue(UseEvenRowBackgroundProperty, value); }
		public bool EnableSelectedRowAppearance { get => (bool)GetValue(EnableSelectedRowAppearanceProperty); set => SetValue(EnableSelectedRowAppearanceProperty, value); }
		public ScrollBarVisibility HorizontalScrollbarVisibility { get => (ScrollBarVisibility)GetValue(HorizontalScrollbarVisibilityProperty); set => SetValue(HorizontalScrollbarVisibilityProperty, value); }
		public ScrollBarVisibility VerticalScrollbarVisibility { get => (ScrollBarVisibility)GetValue(VerticalScrollbarVisibilityProperty); set => SetValue(VerticalScrollbarVisibilityProperty, value); }
		public TableViewMultipleSelectionType MultipleSelectionType { get => (TableViewMultipleSelectionType)GetValue(MultipleSelectionTypeProperty); set => SetValue(MultipleSelectionTypeProperty, value); }
		public bool TotalSummary { get => (bool)GetValue(TotalSummaryProperty); set => SetValue(TotalSummaryProperty, value); }
		public bool GroupSummary { get => (bool)GetValue(GroupSummaryProperty); set => SetValue(GroupSummaryProperty, value); }
		public bool AllowBestFit { get => (bool)GetValue(AllowBestFitProperty); set => SetValue(AllowBestFitProperty, value); }
		public DataTemplate DataRowTemplate { get => (DataTemplate)GetValue(DataRowTemplateProperty); set => SetValue(DataRowTemplateProperty, value); }

		public ObservableCollection<FormatConditionBase> FormatConditions { get; } = new ObservableCollection<FormatConditionBase>();

		public TableViewHitInfo CalcHitInfo(DependencyObject d) { return new TableViewHitInfo(FocusedRowHandle, FocusedColumn); }
		public TableViewHitInfo CalcHitInfo(Point hitTestPoint) { return new TableViewHitInfo(FocusedRowHandle, FocusedColumn); }
	}
}
