// Stand-in for DevExpress (DevExpress.Xpf.WindowsUI): the page view (tabbed pages) and the flip view, with their items.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace DevExpress.Xpf.WindowsUI {
	public class PageView : Selector {
		public static readonly DependencyProperty HeaderProperty = DP.Reg<PageView, object>("Header");
		public static readonly DependencyProperty HideNavigationButtonsProperty = DP.Reg<PageView, bool>("HideNavigationButtons");
		public static readonly DependencyProperty WizardControlButtonPosProperty = DP.Reg<PageView, string>("WizardControlButtonPos");

		public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
		public bool HideNavigationButtons { get => (bool)GetValue(HideNavigationButtonsProperty); set => SetValue(HideNavigationButtonsProperty, value); }
		public string WizardControlButtonPos { get => (string)GetValue(WizardControlButtonPosProperty); set => SetValue(WizardControlButtonPosProperty, value); }

		protected override bool IsItemItsOwnContainerOverride(object item) { return item is PageViewItem; }
		protected override DependencyObject GetContainerForItemOverride() { return new PageViewItem(); }
	}

	public partial class PageViewItem : HeaderedContentControl {
	}

	public class FlipView : Selector {
		protected override bool IsItemItsOwnContainerOverride(object item) { return item is FlipViewItem; }
		protected override DependencyObject GetContainerForItemOverride() { return new FlipViewItem(); }
	}

	public class FlipViewItem : ContentControl {
	}
}
