// Stand-in for DevExpress (DevExpress.Xpf.Bars): links that place a bar item (named by BarItemName) in a bar or menu,
// and the link control that shows an item outside a bar.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DevExpress.Xpf.Bars {
	public abstract class BarItemLinkBase : FrameworkContentElement {
	}

	public partial class BarItemLink : BarItemLinkBase {
		public static readonly DependencyProperty BarItemNameProperty = DP.Reg<BarItemLink, string>("BarItemName");
		public string BarItemName { get => (string)GetValue(BarItemNameProperty); set => SetValue(BarItemNameProperty, value); }
		public BarItem Item { get; set; }
	}

	public class BarButtonItemLink : BarItemLink {
	}

	public class BarCheckItemLink : BarItemLink {
	}

	public class BarSubItemLink : BarItemLink {
	}

	public class BarEditItemLink : BarItemLink {
	}

	public class BarItemLinkControl : ContentControl {
		public static readonly DependencyProperty ItemNameProperty = DP.Reg<BarItemLinkControl, string>("ItemName");
		public static readonly DependencyProperty GlyphProperty = DP.Reg<BarItemLinkControl, ImageSource>("Glyph");
		public static readonly DependencyProperty KeyTipProperty = DP.Reg<BarItemLinkControl, string>("KeyTip");
		public static readonly DependencyProperty ShowKeyTipProperty = DP.Reg<BarItemLinkControl, bool>("ShowKeyTip");
		public static readonly DependencyProperty BarItemDisplayModeProperty = DP.Reg<BarItemLinkControl, BarItemDisplayMode>("BarItemDisplayMode");

		public event RoutedEventHandler Click;

		public string ItemName { get => (string)GetValue(ItemNameProperty); set => SetValue(ItemNameProperty, value); }
		public ImageSource Glyph { get => (ImageSource)GetValue(GlyphProperty); set => SetValue(GlyphProperty, value); }
		public string KeyTip { get => (string)GetValue(KeyTipProperty); set => SetValue(KeyTipProperty, value); }
		public bool ShowKeyTip { get => (bool)GetValue(ShowKeyTipProperty); set => SetValue(ShowKeyTipProperty, value); }
		public BarItemDisplayMode BarItemDisplayMode { get => (BarItemDisplayMode)GetValue(BarItemDisplayModeProperty); set => SetValue(BarItemDisplayModeProperty, value); }

		public void PerformClick() { Click?.Invoke(this, new RoutedEventArgs()); }
	}

	public class BarButtonItemLinkControl : BarItemLinkControl {
	}
}
