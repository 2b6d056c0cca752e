// Stand-in for DevExpress (DevExpress.Xpf.WindowsUI): a page view item's selection (024's sheriff new-case wizard selects its pages).
using System.Windows;
using System.Windows.Controls.Primitives;

namespace DevExpress.Xpf.WindowsUI {
	public partial class PageViewItem {
		public static readonly DependencyProperty IsSelectedProperty = Selector.IsSelectedProperty.AddOwner(typeof(PageViewItem));

		public bool IsSelected { get => (bool)GetValue(IsSelectedProperty); set => SetValue(IsSelectedProperty, value); }
	}
}
