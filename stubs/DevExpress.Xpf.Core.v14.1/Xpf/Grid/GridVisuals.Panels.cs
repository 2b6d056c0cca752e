// Stand-in for DevExpress (DevExpress.Xpf.Grid): the panel of the column headers and the panel of the rows, which
// 024's time ledger tells apart when the grid is right-clicked.
using System.Windows.Controls;

namespace DevExpress.Xpf.Grid {
	public class ColumnHeaderDockPanel : DockPanel {
	}

	public class DataPresenter : DataPresenterBase {
	}
}
