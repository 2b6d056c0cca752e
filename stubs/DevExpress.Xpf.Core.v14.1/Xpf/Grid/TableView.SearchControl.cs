// Stand-in for DevExpress (DevExpress.Xpf.Grid): the search box of a table view (024's assignment dialog focuses it).
using System.Windows.Controls;
using System.Windows.Data;

namespace DevExpress.Xpf.Grid {
	public partial class TableView {
		/// <summary>The box the search text is typed into; its text is the view's SearchString.</summary>
		public new GridSearchControl SearchControl {
			get {
				if (searchControl == null) {
					searchControl = new GridSearchControl(this);
				}
				return searchControl;
			}
		}
		GridSearchControl searchControl;
	}
}
