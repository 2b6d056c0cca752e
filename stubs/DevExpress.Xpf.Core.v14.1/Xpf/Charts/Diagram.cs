// Stand-in for DevExpress (DevExpress.Xpf.Charts): the diagrams of a chart (XY and simple) and the axes of an XY diagram.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Markup;

namespace DevExpress.Xpf.Charts {
	[ContentProperty("Series")]
	public abstract class Diagram : ChartElement {
		public ObservableCollection<Series> Series { get; } = new ObservableCollection<Series>();
	}

	public abstract class Diagram2D : Diagram {
	}

	public class SimpleDiagram2D : Diagram2D {
	}

	public class XYDiagram2D : Diagram2D {
		public static readonly DependencyProperty AxisXProperty = DP.Reg<XYDiagram2D, AxisX2D>("AxisX");
		public static readonly DependencyProperty AxisYProperty = DP.Reg<XYDiagram2D, AxisY2D>("AxisY");
		public static readonly DependencyProperty DefaultPaneProperty = DP.Reg<XYDiagram2D, Pane>("DefaultPane");

		public AxisX2D AxisX { get => (AxisX2D)GetValue(AxisXProperty); set => SetValue(AxisXProperty, value); }
		public AxisY2D AxisY { get => (AxisY2D)GetValue(AxisYProperty); set => SetValue(AxisYProperty, value); }
		public Pane DefaultPane { get => (Pane)GetValue(DefaultPaneProperty); set => SetValue(DefaultPaneProperty, value); }
	}

	public abstract class Axis : ChartElement {
		public static readonly DependencyProperty LabelProperty = DP.Reg<Axis, AxisLabel>("Label");
		public static readonly DependencyProperty TickmarksVisibleProperty = DP.Reg<Axis, bool>("TickmarksVisible", true);

		public AxisLabel Label { get => (AxisLabel)GetValue(LabelProperty); set => SetValue(LabelProperty, value); }
		public bool TickmarksVisible { get => (bool)GetValue(TickmarksVisibleProperty); set => SetValue(TickmarksVisibleProperty, value); }
	}

	public abstract class Axis2D : Axis {
	}

	public class AxisX2D : Axis2D {
	}

	public class AxisY2D : Axis2D {
	}

	public class AxisLabel : ChartElement {
		public static readonly DependencyProperty AngleProperty = DP.Reg<AxisLabel, int>("Angle");
		public static readonly DependencyProperty StringFormatProperty = DP.Reg<AxisLabel, string>("StringFormat");
		public static readonly DependencyProperty TextAlignmentProperty = DP.Reg<AxisLabel, TextAlignment>("TextAlignment");

		public int Angle { get => (int)GetValue(AngleProperty); set => SetValue(AngleProperty, value); }
		public string StringFormat { get => (string)GetValue(StringFormatProperty); set => SetValue(StringFormatProperty, value); }
		public TextAlignment TextAlignment { get => (TextAlignment)GetValue(TextAlignmentProperty); set => SetValue(TextAlignmentProperty, value); }
	}
}
