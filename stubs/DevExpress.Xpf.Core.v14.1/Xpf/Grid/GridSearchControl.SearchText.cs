// Stand-in for DevExpress (DevExpress.Xpf.Grid): the search box of a grid view; its SearchText is the view's SearchString
// (024's associate pages set and clear it).
using System.Windows;
using System.Windows.Data;

namespace DevExpress.Xpf.Grid {
	public partial class GridSearchControl {
		public static readonly DependencyProperty SearchTextProperty = DP.TwoWay<GridSearchControl, string>("SearchText");

		public GridSearchControl() { }
		public GridSearchControl(DataViewBase view) {
			SetBinding(SearchTextProperty, new Binding(nameof(DataViewBase.SearchString)) { Source = view, Mode = BindingMode.TwoWay, UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged });
		}

		public string SearchText { get => (string)GetValue(SearchTextProperty); set => SetValue(SearchTextProperty, value); }
	}
}
