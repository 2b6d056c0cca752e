// Stand-in for DevExpress (DevExpress.Xpf.Bars): the bar manager, which holds the bar items and bars of its content,
// and the bars themselves.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Utils;

namespace DevExpress.Xpf.Bars {
	public class BarManager : ContentControl {
		public static readonly DependencyProperty DXContextMenuProperty = DP.Att<BarManager, object>("DXContextMenu");
		public static object GetDXContextMenu(DependencyObject element) { return element.GetValue(DXContextMenuProperty); }
		public static void SetDXContextMenu(DependencyObject element, object value) { element.SetValue(DXContextMenuProperty, value); }

		public static readonly DependencyProperty CreateStandardLayoutProperty = DP.Reg<BarManager, bool>("CreateStandardLayout");
		public static readonly DependencyProperty CategoryNameProperty = DP.Reg<BarManager, string>("CategoryName");
		public static readonly DependencyProperty PopupCornerRadiusProperty = DP.Reg<BarManager, double>("PopupCornerRadius");

		public bool CreateStandardLayout { get => (bool)GetValue(CreateStandardLayoutProperty); set => SetValue(CreateStandardLayoutProperty, value); }
		public string CategoryName { get => (string)GetValue(CategoryNameProperty); set => SetValue(CategoryNameProperty, value); }
		public double PopupCornerRadius { get => (double)GetValue(PopupCornerRadiusProperty); set => SetValue(PopupCornerRadiusProperty, value); }

		public ObservableCollection<BarItem> Items { get; } = new ObservableCollection<BarItem>();
		public ObservableCollection<Bar> Bars { get; } = new ObservableCollection<Bar>();
	}

	public class BarDockInfo : DependencyObject {
		public static readonly DependencyProperty ContainerTypeProperty = DP.Reg<BarDockInfo, BarContainerType>("ContainerType");
		public BarContainerType ContainerType { get => (BarContainerType)GetValue(ContainerTypeProperty); set => SetValue(ContainerTypeProperty, value); }
	}

	[ContentProperty("Items")]
	public class Bar : FrameworkContentElement {
		public static readonly DependencyProperty CaptionProperty = DP.Reg<Bar, string>("Caption");
		public static readonly DependencyProperty IsMainMenuProperty = DP.Reg<Bar, bool>("IsMainMenu");
		public static readonly DependencyProperty UseWholeRowProperty = DP.Reg<Bar, DefaultBoolean>("UseWholeRow", DefaultBoolean.Default);
		public static readonly DependencyProperty AllowCollapseProperty = DP.Reg<Bar, bool>("AllowCollapse");
		public static readonly DependencyProperty AllowCustomizationMenuProperty = DP.Reg<Bar, bool>("AllowCustomizationMenu", true);
		public static readonly DependencyProperty AllowHideProperty = DP.Reg<Bar, DefaultBoolean>("AllowHide", DefaultBoolean.Default);
		public static readonly DependencyProperty AllowRenameProperty = DP.Reg<Bar, bool>("AllowRename", true);
		public static readonly DependencyProperty BarItemHorizontalIndentProperty = DP.Reg<Bar, double>("BarItemHorizontalIndent");
		public static readonly DependencyProperty BarItemVerticalIndentProperty = DP.Reg<Bar, double>("BarItemVerticalIndent");
		public static readonly DependencyProperty DockInfoProperty = DP.Reg<Bar, BarDockInfo>("DockInfo");
		public static readonly DependencyProperty GlyphSizeProperty = DP.Reg<Bar, GlyphSize>("GlyphSize");
		public static readonly DependencyProperty ItemLinksSourceProperty = DP.Reg<Bar, object>("ItemLinksSource");
		public static readonly DependencyProperty ShowDragWidgetProperty = DP.Reg<Bar, bool>("ShowDragWidget", true);
		public static readonly DependencyProperty MinHeightProperty = DP.Reg<Bar, double>("MinHeight");

		public string Caption { get => (string)GetValue(CaptionProperty); set => SetValue(CaptionProperty, value); }
		public bool IsMainMenu { get => (bool)GetValue(IsMainMenuProperty); set => SetValue(IsMainMenuProperty, value); }
		public DefaultBoolean UseWholeRow { get => (DefaultBoolean)GetValue(UseWholeRowProperty); set => SetValue(UseWholeRowProperty, value); }
		public bool AllowCollapse { get => (bool)GetValue(AllowCollapseProperty); set => SetValue(AllowCollapseProperty, value); }
		public bool AllowCustomizationMenu { get => (bool)GetValue(AllowCustomizationMenuProperty); set => SetValue(AllowCustomizationMenuProperty, value); }
		public DefaultBoolean AllowHide { get => (DefaultBoolean)GetValue(AllowHideProperty); set => SetValue(AllowHideProperty, value); }
		public bool AllowRename { get => (bool)GetValue(AllowRenameProperty); set => SetValue(AllowRenameProperty, value); }
		public double BarItemHorizontalIndent { get => (double)GetValue(BarItemHorizontalIndentProperty); set => SetValue(BarItemHorizontalIndentProperty, value); }
		public double BarItemVerticalIndent { get => (double)GetValue(BarItemVerticalIndentProperty); set => SetValue(BarItemVerticalIndentProperty, value); }
		public BarDockInfo DockInfo { get => (BarDockInfo)GetValue(DockInfoProperty); set => SetValue(DockInfoProperty, value); }
		public GlyphSize GlyphSize { get => (GlyphSize)GetValue(GlyphSizeProperty); set => SetValue(GlyphSizeProperty, value); }
		public object ItemLinksSource { get => GetValue(ItemLinksSourceProperty); set => SetValue(ItemLinksSourceProperty, value); }
		public bool ShowDragWidget { get => (bool)GetValue(ShowDragWidgetProperty); set => SetValue(ShowDragWidgetProperty, value); }
		public double MinHeight { get => (double)GetValue(MinHeightProperty); set => SetValue(MinHeightProperty, value); }

		public ObservableCollection<object> Items { get; } = new ObservableCollection<object>();
		public ObservableCollection<object> ItemLinks { get; } = new ObservableCollection<object>();
	}
}
