// Stand-in for DevExpress (DevExpress.Xpf.Bars): the shown state of a bar item's link, which 024's action window sets.
using System.Windows;

namespace DevExpress.Xpf.Bars {
	public partial class BarItemLink {
		public static readonly DependencyProperty IsVisibleProperty = DP.Reg<BarItemLink, bool>("IsVisible", true);
		public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
	}
}
