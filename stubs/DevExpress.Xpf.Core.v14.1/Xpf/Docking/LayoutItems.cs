// Stand-in for DevExpress (DevExpress.Xpf.Docking): the items of a dock layout: panels and the groups that hold them.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace DevExpress.Xpf.Docking {
	public abstract class BaseLayoutItem : ContentControl {
		public static readonly DependencyProperty CaptionProperty = DP.Reg<BaseLayoutItem, object>("Caption");
		public static readonly DependencyProperty ShowCaptionProperty = DP.Reg<BaseLayoutItem, bool>("ShowCaption", true);
		public static readonly DependencyProperty CaptionLocationProperty = DP.Reg<BaseLayoutItem, CaptionLocation>("CaptionLocation");
		public static readonly DependencyProperty AllowCloseProperty = DP.Reg<BaseLayoutItem, bool>("AllowClose", true);
		public static readonly DependencyProperty ShowMaximizeButtonProperty = DP.Reg<BaseLayoutItem, bool>("ShowMaximizeButton");
		public static readonly DependencyProperty ItemWidthProperty = DP.Reg<BaseLayoutItem, GridLength>("ItemWidth", new GridLength(1, GridUnitType.Star));
		public static readonly DependencyProperty ItemHeightProperty = DP.Reg<BaseLayoutItem, GridLength>("ItemHeight", new GridLength(1, GridUnitType.Star));

		public object Caption { get => GetValue(CaptionProperty); set => SetValue(CaptionProperty, value); }
		public bool ShowCaption { get => (bool)GetValue(ShowCaptionProperty); set => SetValue(ShowCaptionProperty, value); }
		public CaptionLocation CaptionLocation { get => (CaptionLocation)GetValue(CaptionLocationProperty); set => SetValue(CaptionLocationProperty, value); }
		public bool AllowClose { get => (bool)GetValue(AllowCloseProperty); set => SetValue(AllowCloseProperty, value); }
		public bool ShowMaximizeButton { get => (bool)GetValue(ShowMaximizeButtonProperty); set => SetValue(ShowMaximizeButtonProperty, value); }
		public GridLength ItemWidth { get => (GridLength)GetValue(ItemWidthProperty); set => SetValue(ItemWidthProperty, value); }
		public GridLength ItemHeight { get => (GridLength)GetValue(ItemHeightProperty); set => SetValue(ItemHeightProperty, value); }
	}

	public class ContentItem : BaseLayoutItem {
	}

	public class LayoutPanel : ContentItem {
	}

	[ContentProperty("Items")]
	public class LayoutGroup : BaseLayoutItem {
		public static readonly DependencyProperty OrientationProperty = DP.Reg<LayoutGroup, Orientation>("Orientation");
		public Orientation Orientation { get => (Orientation)GetValue(OrientationProperty); set => SetValue(OrientationProperty, value); }
		public ObservableCollection<BaseLayoutItem> Items { get; } = new ObservableCollection<BaseLayoutItem>();
	}

	public class TabbedGroup : LayoutGroup {
	}

	public class AutoHideGroup : LayoutGroup {
		public static readonly DependencyProperty DockTypeProperty = DP.Reg<AutoHideGroup, Dock>("DockType");
		public Dock DockType { get => (Dock)GetValue(DockTypeProperty); set => SetValue(DockTypeProperty, value); }
	}
}
