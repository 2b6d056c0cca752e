// Stand-in for DevExpress (DevExpress.Xpf.Editors): selecting every item of a list box editor (024's narrative and phone log lists).
using System.Collections;

namespace DevExpress.Xpf.Editors {
	public partial class ListBoxEdit {
		/// <summary>Makes every item, from the items source or else the item list, a selected item.</summary>
		public void SelectAll() {
			SelectedItems.Clear();
			IEnumerable source = ItemsSource as IEnumerable ?? Items;
			foreach (object item in source) SelectedItems.Add(item);
		}
	}
}
