// Stand-in for DevExpress (DevExpress.Xpf.Grid): what 024's grid search bar and grid-view maintenance call on the grid:
// its layout saved to and restored from a stream (the columns' order, visibility, width, sorting and grouping, in an
// XtraSerializer document), and the group rows of the first grouped column with their child rows.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DevExpress.Data;

namespace DevExpress.Xpf.Grid {
	public partial class GridControl {
		public void SaveLayoutToStream(Stream stream) {
			var root = new XElement("XtraSerializer", new XAttribute("version", "1.0"), new XAttribute("application", "GridControl"));
			foreach (GridColumn column in Columns)
				root.Add(new XElement("Column",
					new XAttribute("FieldName", column.FieldName ?? string.Empty),
					new XAttribute("Visible", column.Visible),
					new XAttribute("VisibleIndex", column.VisibleIndex),
					new XAttribute("Width", column.Width.Value),
					new XAttribute("SortOrder", column.SortOrder),
					new XAttribute("GroupIndex", column.GroupIndex)));
			var writer = new StreamWriter(stream);
			writer.Write(new XDocument(root).ToString());
			writer.Flush();
		}

		public void RestoreLayoutFromStream(Stream stream) {
			XDocument document = XDocument.Load(stream);
			foreach (XElement entry in document.Root.Elements("Column")) {
				GridColumn column = Columns[(string)entry.Attribute("FieldName")];
				if (column == null) continue;
				column.Visible = (bool)entry.Attribute("Visible");
				column.VisibleIndex = (int)entry.Attribute("VisibleIndex");
				column.Width = new GridColumnWidth((double)entry.Attribute("Width"));
				column.SortOrder = (ColumnSortOrder)Enum.Parse(typeof(ColumnSortOrder), (string)entry.Attribute("SortOrder"));
				column.GroupIndex = (int)entry.Attribute("GroupIndex");
			}
		}

		/// <summary>Group rows have negative handles: -1 for the first value of the grouped column, -2 for the next.</summary>
		public bool IsGroupRowHandle(int rowHandle) { return rowHandle < 0 && -rowHandle <= GroupValues().Count; }

		public int GetChildRowCount(int groupRowHandle) { return ChildRows(groupRowHandle).Count; }

		public int GetChildRowHandle(int groupRowHandle, int childIndex) {
			List<int> rows = ChildRows(groupRowHandle);
			return childIndex >= 0 && childIndex < rows.Count ? rows[childIndex] : InvalidRowHandle;
		}

		private GridColumn GroupedColumn() {
			return Columns.Where(column => column.GroupIndex >= 0).OrderBy(column => column.GroupIndex).FirstOrDefault();
		}

		private List<object> GroupValues() {
			GridColumn column = GroupedColumn();
			var values = new List<object>();
			if (column == null) return values;
			for (int row = 0; row < VisibleRowCount; row++) {
				object value = GetCellValue(row, column);
				if (!values.Any(known => Equals(known, value))) values.Add(value);
			}
			return values;
		}

		private List<int> ChildRows(int groupRowHandle) {
			var rows = new List<int>();
			List<object> values = GroupValues();
			if (groupRowHandle >= 0 || -groupRowHandle > values.Count) return rows;
			object value = values[-groupRowHandle - 1];
			GridColumn column = GroupedColumn();
			for (int row = 0; row < VisibleRowCount; row++) if (Equals(GetCellValue(row, column), value)) rows.Add(row);
			return rows;
		}
	}

	/// <summary>A column collection also finds a column by its name.</summary>
	public partial class ColumnCollectionBase<TColumn> {
		public TColumn GetColumnByName(string name) { return this.FirstOrDefault(column => column.Name == name); }
	}

	/// <summary>The search box of a grid view.</summary>
	public partial class GridSearchControl : System.Windows.Controls.Control {
	}

	public abstract partial class DataViewBase {
		public GridSearchControl SearchControl => searchControl ?? (searchControl = new GridSearchControl(this));
		GridSearchControl searchControl;
	}
}
