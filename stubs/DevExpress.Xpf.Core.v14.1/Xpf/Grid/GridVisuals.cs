// Stand-in for DevExpress (DevExpress.Xpf.Grid): the visual parts of the grid that styles and templates target
// (rows, cells, column headers), the cell data of cell templates, and the grid's commands.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DevExpress.Xpf.Grid {
	public class RowControl : Control {
		public static readonly DependencyProperty IsSelectedProperty = DP.Reg<RowControl, bool>("IsSelected");
		public static readonly DependencyProperty IsFocusedRowProperty = DP.Reg<RowControl, bool>("IsFocusedRow");

		public bool IsSelected { get => (bool)GetValue(IsSelectedProperty); set => SetValue(IsSelectedProperty, value); }
		public bool IsFocusedRow { get => (bool)GetValue(IsFocusedRowProperty); set => SetValue(IsFocusedRowProperty, value); }
	}

	public class CellControl : ContentControl {
	}

	public class LightweightCellEditor : ContentControl {
	}

	public class GridColumnHeader : Button {
	}

	public class ColumnHeader : GridColumnHeader {
	}

	public class DataPresenterBase : Control {
		public static readonly DependencyProperty DragDropScrollViewerStyleProperty = DP.Att<DataPresenterBase, Style>("DragDropScrollViewerStyle");
		public static Style GetDragDropScrollViewerStyle(DependencyObject element) { return (Style)element.GetValue(DragDropScrollViewerStyleProperty); }
		public static void SetDragDropScrollViewerStyle(DependencyObject element, Style value) { element.SetValue(DragDropScrollViewerStyleProperty, value); }
	}

	/// <summary>The data context of a cell template: the cell's value, row and column.</summary>
	public class GridCellData : DependencyObject {
		public static readonly DependencyProperty ValueProperty = DP.Reg<GridCellData, object>("Value");
		public object Value { get => GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
		public object Row { get; set; }
		public ColumnBase Column { get; set; }
		public RowData RowData { get; set; }
		public DataViewBase View { get; set; }
	}

	public static class GridCommand {
		public static readonly RoutedCommand CopyCell = new RoutedCommand("CopyCell", typeof(GridCommand));
	}

	public class MenuItemCollection : ObservableCollection<object> {
	}
}
