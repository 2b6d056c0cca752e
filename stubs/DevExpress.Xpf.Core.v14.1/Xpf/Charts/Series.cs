// Stand-in for DevExpress (DevExpress.Xpf.Charts): the series of a chart (side-by-side bars, pie), their points, labels and bar models.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Markup;

namespace DevExpress.Xpf.Charts {
	[ContentProperty("Points")]
	public abstract class Series : ChartElement {
		public static readonly DependencyProperty DisplayNameProperty = DP.Reg<Series, string>("DisplayName");
		public static readonly DependencyProperty LabelProperty = DP.Reg<Series, SeriesLabel>("Label");
		public static readonly DependencyProperty LabelsVisibilityProperty = DP.Reg<Series, bool>("LabelsVisibility");
		public static readonly DependencyProperty LegendTextPatternProperty = DP.Reg<Series, string>("LegendTextPattern");
		public static readonly DependencyProperty ArgumentDataMemberProperty = DP.Reg<Series, string>("ArgumentDataMember");
		public static readonly DependencyProperty ValueDataMemberProperty = DP.Reg<Series, string>("ValueDataMember");
		public static readonly DependencyProperty DataSourceProperty = DP.Reg<Series, object>("DataSource");

		public string DisplayName { get => (string)GetValue(DisplayNameProperty); set => SetValue(DisplayNameProperty, value); }
		public SeriesLabel Label { get => (SeriesLabel)GetValue(LabelProperty); set => SetValue(LabelProperty, value); }
		public bool LabelsVisibility { get => (bool)GetValue(LabelsVisibilityProperty); set => SetValue(LabelsVisibilityProperty, value); }
		public string LegendTextPattern { get => (string)GetValue(LegendTextPatternProperty); set => SetValue(LegendTextPatternProperty, value); }
		public string ArgumentDataMember { get => (string)GetValue(ArgumentDataMemberProperty); set => SetValue(ArgumentDataMemberProperty, value); }
		public string ValueDataMember { get => (string)GetValue(ValueDataMemberProperty); set => SetValue(ValueDataMemberProperty, value); }
		public object DataSource { get => GetValue(DataSourceProperty); set => SetValue(DataSourceProperty, value); }
		public ObservableCollection<SeriesPoint> Points { get; } = new ObservableCollection<SeriesPoint>();
	}

	public abstract class XYSeries2D : Series {
	}

	public class BarSeries2D : XYSeries2D {
		public static readonly DependencyProperty ModelProperty = DP.Reg<BarSeries2D, Bar2DModel>("Model");
		public Bar2DModel Model { get => (Bar2DModel)GetValue(ModelProperty); set => SetValue(ModelProperty, value); }
	}

	public class BarSideBySideSeries2D : BarSeries2D {
	}

	public abstract class PieSeries : Series {
	}

	public class PieSeries2D : PieSeries {
	}

	public class SeriesLabel : ChartElement {
		public static readonly DependencyProperty TextAlignmentProperty = DP.Reg<SeriesLabel, TextAlignment>("TextAlignment");
		public TextAlignment TextAlignment { get => (TextAlignment)GetValue(TextAlignmentProperty); set => SetValue(TextAlignmentProperty, value); }
	}

	public class SeriesPoint : DependencyObject {
		public static readonly DependencyProperty ArgumentProperty = DP.Reg<SeriesPoint, string>("Argument");
		public static readonly DependencyProperty ValueProperty = DP.Reg<SeriesPoint, double>("Value");

		public SeriesPoint() { }
		public SeriesPoint(string argument, double value) { Argument = argument; Value = value; }
		public string Argument { get => (string)GetValue(ArgumentProperty); set => SetValue(ArgumentProperty, value); }
		public double Value { get => (double)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
	}

	public abstract class Bar2DModel : DependencyObject {
	}

	public class Quasi3DBar2DModel : Bar2DModel {
	}
}
