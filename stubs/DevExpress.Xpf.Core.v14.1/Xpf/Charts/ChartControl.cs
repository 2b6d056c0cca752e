// Stand-in for DevExpress (DevExpress.Xpf.Charts): the chart control with its diagram, legend, titles and series.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace DevExpress.Xpf.Charts {
	public abstract class ChartElement : Control {
	}

	[ContentProperty("Diagram")]
	public class ChartControl : Control {
		public static readonly DependencyProperty DiagramProperty = DP.Reg<ChartControl, Diagram>("Diagram");
		public static readonly DependencyProperty LegendProperty = DP.Reg<ChartControl, Legend>("Legend");
		public static readonly DependencyProperty AutoLayoutModeProperty = DP.Reg<ChartControl, string>("AutoLayoutMode");
		public static readonly DependencyProperty DataSourceProperty = DP.Reg<ChartControl, object>("DataSource");

		public Diagram Diagram { get => (Diagram)GetValue(DiagramProperty); set => SetValue(DiagramProperty, value); }
		public Legend Legend { get => (Legend)GetValue(LegendProperty); set => SetValue(LegendProperty, value); }
		public string AutoLayoutMode { get => (string)GetValue(AutoLayoutModeProperty); set => SetValue(AutoLayoutModeProperty, value); }
		public object DataSource { get => GetValue(DataSourceProperty); set => SetValue(DataSourceProperty, value); }
		public ObservableCollection<object> Titles { get; } = new ObservableCollection<object>();
		public ObservableCollection<Series> Series { get; } = new ObservableCollection<Series>();
	}

	public enum HorizontalPosition { LeftOutside, Left, Center, Right, RightOutside }
	public enum VerticalPosition { TopOutside, Top, Center, CenterOutside, Bottom, BottomOutside }

	public class Legend : ChartElement {
		public static readonly DependencyProperty HorizontalPositionProperty = DP.Reg<Legend, HorizontalPosition>("HorizontalPosition", HorizontalPosition.RightOutside);
		public static readonly DependencyProperty VerticalPositionProperty = DP.Reg<Legend, VerticalPosition>("VerticalPosition", VerticalPosition.Top);

		public HorizontalPosition HorizontalPosition { get => (HorizontalPosition)GetValue(HorizontalPositionProperty); set => SetValue(HorizontalPositionProperty, value); }
		public VerticalPosition VerticalPosition { get => (VerticalPosition)GetValue(VerticalPositionProperty); set => SetValue(VerticalPositionProperty, value); }
	}

	public class Pane : ChartElement {
	}
}
