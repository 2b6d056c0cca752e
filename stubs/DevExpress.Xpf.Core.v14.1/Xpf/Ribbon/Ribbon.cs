// Stand-in for DevExpress (DevExpress.Xpf.Ribbon): the ribbon window, the ribbon and its page categories, pages and groups.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;

namespace DevExpress.Xpf.Ribbon {
	public enum RibbonStyle { Office2007, Office2010, TabletOffice, OfficeSlim }

	public class DXRibbonWindow : DXWindow {
	}

	[ContentProperty("Categories")]
	public class RibbonControl : Control {
		public static readonly DependencyProperty RibbonStyleProperty = DP.Reg<RibbonControl, RibbonStyle>("RibbonStyle");
		public static readonly DependencyProperty ShowApplicationButtonProperty = DP.Reg<RibbonControl, bool>("ShowApplicationButton", true);
		public static readonly DependencyProperty SelectedPageProperty = DP.TwoWay<RibbonControl, RibbonPage>("SelectedPage");

		public RibbonStyle RibbonStyle { get => (RibbonStyle)GetValue(RibbonStyleProperty); set => SetValue(RibbonStyleProperty, value); }
		public bool ShowApplicationButton { get => (bool)GetValue(ShowApplicationButtonProperty); set => SetValue(ShowApplicationButtonProperty, value); }
		public RibbonPage SelectedPage { get => (RibbonPage)GetValue(SelectedPageProperty); set => SetValue(SelectedPageProperty, value); }
		public ObservableCollection<RibbonPageCategoryBase> Categories { get; } = new ObservableCollection<RibbonPageCategoryBase>();
	}

	public class DXRibbonControl : RibbonControl {
	}

	[ContentProperty("Pages")]
	public abstract class RibbonPageCategoryBase : FrameworkContentElement {
		public ObservableCollection<RibbonPage> Pages { get; } = new ObservableCollection<RibbonPage>();
	}

	public class RibbonDefaultPageCategory : RibbonPageCategoryBase {
	}

	public class RibbonPageCategory : RibbonPageCategoryBase {
		public static readonly DependencyProperty CaptionProperty = DP.Reg<RibbonPageCategory, string>("Caption");
		public string Caption { get => (string)GetValue(CaptionProperty); set => SetValue(CaptionProperty, value); }
	}

	[ContentProperty("Groups")]
	public class RibbonPage : FrameworkContentElement {
		public static readonly DependencyProperty CaptionProperty = DP.Reg<RibbonPage, object>("Caption");
		public static readonly DependencyProperty IsVisibleProperty = DP.Reg<RibbonPage, bool>("IsVisible", true);

		public object Caption { get => GetValue(CaptionProperty); set => SetValue(CaptionProperty, value); }
		public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
		public ObservableCollection<RibbonPageGroup> Groups { get; } = new ObservableCollection<RibbonPageGroup>();
	}

	[ContentProperty("ItemLinks")]
	public class RibbonPageGroup : FrameworkContentElement {
		public static readonly DependencyProperty CaptionProperty = DP.Reg<RibbonPageGroup, string>("Caption");
		public static readonly DependencyProperty IsVisibleProperty = DP.Reg<RibbonPageGroup, bool>("IsVisible", true);

		public string Caption { get => (string)GetValue(CaptionProperty); set => SetValue(CaptionProperty, value); }
		public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
		public ObservableCollection<object> ItemLinks { get; } = new ObservableCollection<object>();
	}

	[ContentProperty("ItemLinks")]
	public class BarButtonGroup : BarItem {
		public ObservableCollection<object> ItemLinks { get; } = new ObservableCollection<object>();
	}
}
