// Stand-in for DevExpress (DevExpress.Xpf.Grid): the grid and tree list columns and their collections.
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.XtraGrid;

namespace DevExpress.Xpf.Grid {
	public partial class ColumnBase : FrameworkContentElement {
		public static readonly DependencyProperty FieldNameProperty = DP.Reg<ColumnBase, string>("FieldName", string.Empty);
		public static readonly DependencyProperty HeaderProperty = DP.Reg<ColumnBase, object>("Header");
		public static readonly DependencyProperty HeaderTemplateProperty = DP.Reg<ColumnBase, DataTemplate>("HeaderTemplate");
		public static readonly DependencyProperty HeaderStyleProperty = DP.Reg<ColumnBase, Style>("HeaderStyle");
		public static readonly DependencyProperty HorizontalHeaderContentAlignmentProperty = DP.Reg<ColumnBase, HorizontalAlignment>("HorizontalHeaderContentAlignment");
		public static readonly DependencyProperty VisibleProperty = DP.Reg<ColumnBase, bool>("Visible", true);
		public static readonly DependencyProperty VisibleIndexProperty = DP.Reg<ColumnBase, int>("VisibleIndex", -1);
		public static readonly DependencyProperty WidthProperty = DP.Reg<ColumnBase, GridColumnWidth>("Width", new GridColumnWidth(1, GridColumnUnitType.Auto));
		public static readonly DependencyProperty MinWidthProperty = DP.Reg<ColumnBase, double>("MinWidth");
		public static readonly DependencyProperty MaxWidthProperty = DP.Reg<ColumnBase, double>("MaxWidth", double.PositiveInfinity);
		public static readonly DependencyProperty MinHeightProperty = DP.Reg<ColumnBase, double>("MinHeight");
		public static readonly DependencyProperty MaxHeightProperty = DP.Reg<ColumnBase, double>("MaxHeight", double.PositiveInfinity);
		public static readonly DependencyProperty ForegroundProperty = DP.Reg<ColumnBase, Brush>("Foreground");
		public static readonly DependencyProperty FixedWidthProperty = DP.Reg<ColumnBase, bool>("FixedWidth");
		public static readonly DependencyProperty FixedProperty = DP.Reg<ColumnBase, FixedStyle>("Fixed");
		public static readonly DependencyProperty AllowEditingProperty = DP.Reg<ColumnBase, DefaultBoolean>("AllowEditing", DefaultBoolean.Default);
		public static readonly DependencyProperty AllowBestFitProperty = DP.Reg<ColumnBase, DefaultBoolean>("AllowBestFit", DefaultBoolean.Default);
		public static readonly DependencyProperty AllowFocusProperty = DP.Reg<ColumnBase, bool>("AllowFocus", true);
		public static readonly DependencyProperty ReadOnlyProperty = DP.Reg<ColumnBase, bool>("ReadOnly");
		public static readonly DependencyProperty AllowResizingProperty = DP.Reg<ColumnBase, DefaultBoolean>("AllowResizing", DefaultBoolean.Default);
		public static readonly DependencyProperty AllowSortingProperty = DP.Reg<ColumnBase, DefaultBoolean>("AllowSorting", DefaultBoolean.Default);
		public static readonly DependencyProperty AllowColumnFilteringProperty = DP.Reg<ColumnBase, DefaultBoolean>("AllowColumnFiltering", DefaultBoolean.Default);
		public static readonly DependencyProperty BestFitProperty = DP.Reg<ColumnBase, bool>("BestFit");
		public static readonly DependencyProperty CellTemplateProperty = DP.Reg<ColumnBase, DataTemplate>("CellTemplate");
		public static readonly DependencyProperty CellDisplayTemplateProperty = DP.Reg<ColumnBase, DataTemplate>("CellDisplayTemplate");
		public static readonly DependencyProperty DisplayTemplateProperty = DP.Reg<ColumnBase, ControlTemplate>("DisplayTemplate");
		public static readonly DependencyProperty CellStyleProperty = DP.Reg<ColumnBase, Style>("CellStyle");
		public static readonly DependencyProperty EditSettingsProperty = DP.Reg<ColumnBase, BaseEditSettings>("EditSettings");
		public static readonly DependencyProperty SortIndexProperty = DP.Reg<ColumnBase, int>("SortIndex", -1);
		public static readonly DependencyProperty SortOrderProperty = DP.Reg<ColumnBase, ColumnSortOrder>("SortOrder");
		public static readonly DependencyProperty SortModeProperty = DP.Reg<ColumnBase, ColumnSortMode>("SortMode");
		public static readonly DependencyProperty UnboundTypeProperty = DP.Reg<ColumnBase, UnboundColumnType>("UnboundType");
		public static readonly DependencyProperty UnboundExpressionProperty = DP.Reg<ColumnBase, string>("UnboundExpression", string.Empty);
		public static readonly DependencyProperty UnboundExpressionModeProperty = DP.Reg<ColumnBase, UnboundExpressionMode>("UnboundExpressionMode");
		public static readonly DependencyProperty FilterModeProperty = DP.Reg<ColumnBase, ColumnFilterMode>("FilterMode");
		public static readonly DependencyProperty FilterProperty = DP.Reg<ColumnBase, AutoFilterCondition>("Filter");
		public static readonly DependencyProperty ShowInColumnChooserProperty = DP.Reg<ColumnBase, bool>("ShowInColumnChooser", true);
		public static readonly DependencyProperty ShowInCustomizationFormProperty = DP.Reg<ColumnBase, bool>("ShowInCustomizationForm", true);
		public static readonly DependencyProperty IsSmartProperty = DP.Reg<ColumnBase, bool>("IsSmart");

		public string FieldName { get => (string)GetValue(FieldNameProperty); set => SetValue(FieldNameProperty, value); }
		public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
		public DataTemplate HeaderTemplate { get => (DataTemplate)GetValue(HeaderTemplateProperty); set => SetValue(HeaderTemplateProperty, value); }
		public Style HeaderStyle { get => (Style)GetValue(HeaderStyleProperty); set => SetValue(HeaderStyleProperty, value); }
		public HorizontalAlignment HorizontalHeaderContentAlignment { get => (HorizontalAlignment)GetValue(HorizontalHeaderContentAlignmentProperty); set => SetValue(HorizontalHeaderContentAlignmentProperty, value); }
		public bool Visible { get => (bool)GetValue(VisibleProperty); set => SetValue(VisibleProperty, value); }
		public int VisibleIndex { get => (int)GetValue(VisibleIndexProperty); set => SetValue(VisibleIndexProperty, value); }
		public GridColumnWidth Width { get => (GridColumnWidth)GetValue(WidthProperty); set => SetValue(WidthProperty, value); }
		public double MinWidth { get => (double)GetValue(MinWidthProperty); set => SetValue(MinWidthProperty, value); }
		public double MaxWidth { get => (double)GetValue(MaxWidthProperty); set => SetValue(MaxWidthProperty, value); }
		public double MinHeight { get => (double)GetValue(MinHeightProperty); set => SetValue(MinHeightProperty, value); }
		public double MaxHeight { get => (double)GetValue(MaxHeightProperty); set => SetValue(MaxHeightProperty, value); }
		public Brush Foreground { get => (Brush)GetValue(ForegroundProperty); set => SetValue(ForegroundProperty, value); }
		public bool FixedWidth { get => (bool)GetValue(FixedWidthProperty); set => SetValue(FixedWidthProperty, value); }
		public FixedStyle Fixed { get => (FixedStyle)GetValue(FixedProperty); set => SetValue(FixedProperty, value); }
		public DefaultBoolean AllowEditing { get => (DefaultBoolean)GetValue(AllowEditingProperty); set => SetValue(AllowEditingProperty, value); }
		public DefaultBoolean AllowBestFit { get => (DefaultBoolean)GetValue(AllowBestFitProperty); set => SetValue(AllowBestFitProperty, value); }
		public bool AllowFocus { get => (bool)GetValue(AllowFocusProperty); set => SetValue(AllowFocusProperty, value); }
		public bool ReadOnly { get => (bool)GetValue(ReadOnlyProperty); set => SetValue(ReadOnlyProperty, value); }
		public DefaultBoolean AllowResizing { get => (DefaultBoolean)GetValue(AllowResizingProperty); set => SetValue(AllowResizingProperty, value); }
		public DefaultBoolean AllowSorting { get => (DefaultBoolean)GetValue(AllowSortingProperty); set => SetValue(AllowSortingProperty, value); }
		public DefaultBoolean AllowColumnFiltering { get => (DefaultBoolean)GetValue(AllowColumnFilteringProperty); set => SetValue(AllowColumnFilteringProperty, value); }
		public bool BestFit { get => (bool)GetValue(BestFitProperty); set => SetValue(BestFitProperty, value); }
		public DataTemplate CellTemplate { get => (DataTemplate)GetValue(CellTemplateProperty); set => SetValue(CellTemplateProperty, value); }
		public DataTemplate CellDisplayTemplate { get => (DataTemplate)GetValue(CellDisplayTemplateProperty); set => SetValue(CellDisplayTemplateProperty, value); }
		public ControlTemplate DisplayTemplate { get => (ControlTemplate)GetValue(DisplayTemplateProperty); set => SetValue(DisplayTemplateProperty, value); }
		public Style CellStyle { get => (Style)GetValue(CellStyleProperty); set => SetValue(CellStyleProperty, value); }
		public BaseEditSettings EditSettings { get => (BaseEditSettings)GetValue(EditSettingsProperty); set => SetValue(EditSettingsProperty, value); }
		public int SortIndex { get => (int)GetValue(SortIndexProperty); set => SetValue(SortIndexProperty, value); }
		public ColumnSortOrder SortOrder { get => (ColumnSortOrder)GetValue(SortOrderProperty); set => SetValue(SortOrderProperty, value); }
		public ColumnSortMode SortMode { get => (ColumnSortMode)GetValue(SortModeProperty); set => SetValue(SortModeProperty, value); }
		public UnboundColumnType UnboundType { get => (UnboundColumnType)GetValue(UnboundTypeProperty); set => SetValue(UnboundTypeProperty, value); }
		public string UnboundExpression { get => (string)GetValue(UnboundExpressionProperty); set => SetValue(UnboundExpressionProperty, value); }
		public UnboundExpressionMode UnboundExpressionMode { get => (UnboundExpressionMode)GetValue(UnboundExpressionModeProperty); set => SetValue(UnboundExpressionModeProperty, value); }
		public ColumnFilterMode FilterMode { get => (ColumnFilterMode)GetValue(FilterModeProperty); set => SetValue(FilterModeProperty, value); }
		public AutoFilterCondition Filter { get => (AutoFilterCondition)GetValue(FilterProperty); set => SetValue(FilterProperty, value); }
		public bool ShowInColumnChooser { get => (bool)GetValue(ShowInColumnChooserProperty); set => SetValue(ShowInColumnChooserProperty, value); }
		public bool ShowInCustomizationForm { get => (bool)GetValue(ShowInCustomizationFormProperty); set => SetValue(ShowInCustomizationFormProperty, value); }
		public bool IsSmart { get => (bool)GetValue(IsSmartProperty); set => SetValue(IsSmartProperty, value); }

		/// <summary>The caption shown in the column's header: the header, else the field name.</summary>
		public object HeaderCaption => Header ?? FieldName;

		/// <summary>The binding of the column's cells; a plain property, so that XAML hands the binding itself over.</summary>
		public BindingBase Binding { get; set; }
		public BindingBase DisplayMemberBinding { get; set; }
	}

	public class GridColumn : ColumnBase {
		public static readonly DependencyProperty GroupIndexProperty = DP.Reg<GridColumn, int>("GroupIndex", -1);
		public static readonly DependencyProperty AllowGroupingProperty = DP.Reg<GridColumn, DefaultBoolean>("AllowGrouping", DefaultBoolean.Default);

		public int GroupIndex { get => (int)GetValue(GroupIndexProperty); set => SetValue(GroupIndexProperty, value); }
		public DefaultBoolean AllowGrouping { get => (DefaultBoolean)GetValue(AllowGroupingProperty); set => SetValue(AllowGroupingProperty, value); }
	}

	public class TreeListColumn : ColumnBase {
	}

	/// <summary>A column collection that also finds a column by its field name.</summary>
	public partial class ColumnCollectionBase<TColumn> : ObservableCollection<TColumn> where TColumn : ColumnBase {
		public TColumn this[string fieldName] => this.FirstOrDefault(column => column.FieldName == fieldName);
		public TColumn GetColumnByFieldName(string fieldName) { return this[fieldName]; }
	}

	public class GridColumnCollection : ColumnCollectionBase<GridColumn> {
	}

	public class TreeListColumnCollection : ColumnCollectionBase<TreeListColumn> {
	}
}
