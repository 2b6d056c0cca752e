// Stand-in for DevExpress (DevExpress.Xpf.Editors): selecting every item of a check-list combo box (024's task calendar).
using System.Collections.Generic;

namespace DevExpress.Xpf.Editors {
	public partial class ComboBoxEdit {
		/// <summary>Makes the edit value the list of the value members of all items.</summary>
		public void SelectAllItems() {
			var values = new List<object>();
			foreach (object item in ListItems) values.Add(GetValueMember(item));
			EditValue = values;
		}
	}
}
