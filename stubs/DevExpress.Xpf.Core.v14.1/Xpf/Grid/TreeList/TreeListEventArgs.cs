// Stand-in for DevExpress (DevExpress.Xpf.Grid.TreeList): the event data of the tree list view, its row data and node image selector.
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace DevExpress.Xpf.Grid.TreeList {
	public delegate void TreeListNodeEventHandler(object sender, TreeListNodeEventArgs e);
	public delegate void TreeListNodeFilterEventHandler(object sender, TreeListNodeFilterEventArgs e);
	public delegate void TreeListNodeChangedEventHandler(object sender, TreeListNodeChangedEventArgs e);
	public delegate void TreeListSelectionChangedEventHandler(object sender, TreeListSelectionChangedEventArgs e);
	public delegate void TreeListCellValueChangedEventHandler(object sender, TreeListCellValueChangedEventArgs e);

	public class TreeListNodeEventArgs : RoutedEventArgs {
		public TreeListNodeEventArgs(TreeListNode node) { Node = node; }
		public TreeListNode Node { get; }
		public object Row => Node?.Content;
	}

	public class TreeListNodeFilterEventArgs : TreeListNodeEventArgs {
		public TreeListNodeFilterEventArgs(TreeListNode node) : base(node) { Visible = true; }
		public bool Visible { get; set; }
	}

	public enum NodeChangeType { Add, Remove, Expand, Collapse, CheckBox, IsCheckBoxEnabled, Image, Content, ExpandButtonVisibility }

	public class TreeListNodeChangedEventArgs : TreeListNodeEventArgs {
		public TreeListNodeChangedEventArgs(TreeListNode node, NodeChangeType changeType) : base(node) { ChangeType = changeType; }
		public NodeChangeType ChangeType { get; }
	}

	public class TreeListSelectionChangedEventArgs : RoutedEventArgs {
		public TreeListSelectionChangedEventArgs(TreeListNode node, CollectionChangeAction action) { Node = node; Action = action; }
		public TreeListNode Node { get; }
		public CollectionChangeAction Action { get; }
	}

	public class TreeListCellValueChangedEventArgs : CellValueChangedEventArgs {
		public TreeListCellValueChangedEventArgs(TreeListView view, TreeListNode node, ColumnBase column, object value, object oldValue)
			: base(view, node?.Content, node?.RowHandle ?? DataControlBase.InvalidRowHandle, column, value, oldValue) { Node = node; }
		public TreeListNode Node { get; }
	}

	public class TreeListRowData : RowData {
		public TreeListRowData(TreeListNode node) : base(node?.Content, node?.RowHandle ?? DataControlBase.InvalidRowHandle) { Node = node; }
		public TreeListNode Node { get; }
	}

	public abstract class TreeListNodeImageSelector {
		public abstract ImageSource Select(TreeListRowData rowData);
	}

}
