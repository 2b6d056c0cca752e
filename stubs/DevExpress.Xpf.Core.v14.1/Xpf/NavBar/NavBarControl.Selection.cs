// Stand-in for DevExpress (DevExpress.Xpf.NavBar): the active group of the navigation bar and the selected item of a
// group, which 024's side menus set.
namespace DevExpress.Xpf.NavBar {
	public partial class NavBarControl {
		NavBarGroup activeGroup;
		/// <summary>The group shown open; the first group until one is set.</summary>
		public NavBarGroup ActiveGroup {
			get => activeGroup ?? (Groups.Count > 0 ? Groups[0] : null);
			set => activeGroup = value;
		}
	}

	public partial class NavBarGroup {
		NavBarItem selectedItem;
		/// <summary>The selected item of the group; selecting one marks it IsSelected and clears the one before.</summary>
		public NavBarItem SelectedItem {
			get => selectedItem;
			set {
				if (selectedItem != null) selectedItem.IsSelected = false;
				selectedItem = value;
				if (selectedItem != null) selectedItem.IsSelected = true;
			}
		}
	}
}
