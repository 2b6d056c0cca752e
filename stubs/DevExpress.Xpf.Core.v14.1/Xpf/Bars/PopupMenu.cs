// Stand-in for DevExpress (DevExpress.Xpf.Bars): the popup (context) menu of bar items, and the bar name scope.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;

namespace DevExpress.Xpf.Bars {
	[ContentProperty("Items")]
	public class PopupMenu : Popup {
		public ObservableCollection<object> Items { get; } = new ObservableCollection<object>();
		public ObservableCollection<object> ItemLinks { get; } = new ObservableCollection<object>();

		public void ShowPopup(UIElement control) { PlacementTarget = control; IsOpen = true; }
		public void ClosePopup() { IsOpen = false; }
	}

	public class BarPopupMenu : PopupMenu {
	}

	public static class BarNameScope {
		public static readonly DependencyProperty IsScopeOwnerProperty = DP.Att<BarManager, bool>("IsScopeOwner");
		public static bool GetIsScopeOwner(DependencyObject element) { return (bool)element.GetValue(IsScopeOwnerProperty); }
		public static void SetIsScopeOwner(DependencyObject element, bool value) { element.SetValue(IsScopeOwnerProperty, value); }
	}
}
