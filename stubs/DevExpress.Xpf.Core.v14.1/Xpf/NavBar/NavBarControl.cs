// Stand-in for DevExpress (DevExpress.Xpf.NavBar): the navigation bar with its view, groups and items.
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace DevExpress.Xpf.NavBar {
	[ContentProperty("Groups")]
	public partial class NavBarControl : Control {
		public static readonly DependencyProperty ViewProperty = DP.Reg<NavBarControl, NavBarViewBase>("View");
		public NavBarViewBase View { get => (NavBarViewBase)GetValue(ViewProperty); set => SetValue(ViewProperty, value); }
		public ObservableCollection<NavBarGroup> Groups { get; } = new ObservableCollection<NavBarGroup>();
	}

	public abstract class NavBarViewBase : Control {
	}

	public class ExplorerBarView : NavBarViewBase {
	}

	public class NavigationPaneView : NavBarViewBase {
	}

	public class SideBarView : NavBarViewBase {
	}

	[ContentProperty("Items")]
	public partial class NavBarGroup : FrameworkContentElement {
		public static readonly DependencyProperty HeaderProperty = DP.Reg<NavBarGroup, object>("Header");
		public static readonly DependencyProperty IsExpandedProperty = DP.TwoWay<NavBarGroup, bool>("IsExpanded", true);
		public static readonly DependencyProperty IsVisibleProperty = DP.Reg<NavBarGroup, bool>("IsVisible", true);

		public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
		public bool IsExpanded { get => (bool)GetValue(IsExpandedProperty); set => SetValue(IsExpandedProperty, value); }
		public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
		public ObservableCollection<NavBarItem> Items { get; } = new ObservableCollection<NavBarItem>();
	}

	[ContentProperty("Content")]
	public class NavBarItem : FrameworkContentElement {
		public static readonly DependencyProperty ContentProperty = DP.Reg<NavBarItem, object>("Content");
		public static readonly DependencyProperty TemplateProperty = DP.Reg<NavBarItem, DataTemplate>("Template");
		public static readonly DependencyProperty IsVisibleProperty = DP.Reg<NavBarItem, bool>("IsVisible", true);
		public static readonly DependencyProperty IsSelectedProperty = DP.TwoWay<NavBarItem, bool>("IsSelected");

		public event EventHandler Click;

		public object Content { get => GetValue(ContentProperty); set => SetValue(ContentProperty, value); }
		public DataTemplate Template { get => (DataTemplate)GetValue(TemplateProperty); set => SetValue(TemplateProperty, value); }
		public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
		public bool IsSelected { get => (bool)GetValue(IsSelectedProperty); set => SetValue(IsSelectedProperty, value); }

		public void PerformClick() { Click?.Invoke(this, EventArgs.Empty); }
	}
}
