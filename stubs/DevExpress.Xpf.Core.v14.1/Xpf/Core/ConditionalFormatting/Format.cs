// Stand-in for DevExpress (DevExpress.Xpf.Core.ConditionalFormatting): the appearance that a format condition applies.
using System.Windows;
using System.Windows.Media;

namespace DevExpress.Xpf.Core.ConditionalFormatting {
	public class Format : Freezable {
		public static readonly DependencyProperty ForegroundProperty = DP.Reg<Format, Brush>("Foreground");
		public static readonly DependencyProperty BackgroundProperty = DP.Reg<Format, Brush>("Background");
		public static readonly DependencyProperty FontWeightProperty = DP.Reg<Format, FontWeight>("FontWeight", FontWeights.Normal);
		public static readonly DependencyProperty FontStyleProperty = DP.Reg<Format, FontStyle>("FontStyle", FontStyles.Normal);

		public Brush Foreground { get => (Brush)GetValue(ForegroundProperty); set => SetValue(ForegroundProperty, value); }
		public Brush Background { get => (Brush)GetValue(BackgroundProperty); set => SetValue(BackgroundProperty, value); }
		public FontWeight FontWeight { get => (FontWeight)GetValue(FontWeightProperty); set => SetValue(FontWeightProperty, value); }
		public FontStyle FontStyle { get => (FontStyle)GetValue(FontStyleProperty); set => SetValue(FontStyleProperty, value); }

		protected override Freezable CreateInstanceCore() { return new Format(); }
	}
}
