// Stand-in for DevExpress (DevExpress.Xpf.Grid): the view's context menu and what it was opened on (the cell's row and its cells), which DorreRa's case plan set-up reads.
using System.Collections.Generic;

namespace DevExpress.Xpf.Grid {
	public partial class TableView {
		public GridPopupMenu GridMenu { get; } = new GridPopupMenu();
	}

	public class GridPopupMenu {
		/// <summary>What the menu was opened on; Nothing while it is closed.</summary>
		public GridMenuInfo MenuInfo { get; set; }
	}

	public class GridMenuInfo {
	}

	public class GridCellMenuInfo : GridMenuInfo {
		public GridCellMenuInfo(RowData row) { Row = row; }
		public RowData Row { get; }
	}

	/// <summary>A row's data with the data of its cells, the non-fixed ones in column order.</summary>
	public class ColumnsRowDataBase : RowData {
		public ColumnsRowDataBase(object row, int rowHandle) : base(row, rowHandle) { }
		public IList<GridCellData> FixedNoneCellData { get; } = new List<GridCellData>();
	}

}
