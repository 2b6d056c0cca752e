// Stand-in for DevExpress (DevExpress.Xpf.Grid): the tree list view and its hit information. It holds its nodes and the focused node.
using System.Collections.Generic;
using System.Windows;
using DevExpress.Xpf.Grid.TreeList;

namespace DevExpress.Xpf.Grid {
	public enum TreeListViewHitTest { None, Row, RowCell, ColumnHeader }

	public class TreeListViewHitInfo : GridViewHitInfoBase {
		public TreeListViewHitInfo(TreeListNode node, ColumnBase column) : base(node?.RowHandle ?? DataControlBase.InvalidRowHandle, column) { Node = node; }
		public TreeListNode Node { get; }
		public TreeListViewHitTest HitTest => Node == null ? TreeListViewHitTest.None : Column == null ? TreeListViewHitTest.Row : TreeListViewHitTest.RowCell;
	}

	public class TreeListView : DataViewBase {
		public static readonly DependencyProperty AutoWidthProperty = DP.Reg<TreeListView, bool>("AutoWidth");
		public static readonly DependencyProperty AutoExpandAllNodesProperty = DP.Reg<TreeListView, bool>("AutoExpandAllNodes");
		public static readonly DependencyProperty BestFitAreaProperty = DP.Reg<TreeListView, BestFitArea>("BestFitArea", BestFitArea.All);
		public static readonly DependencyProperty KeyFieldNameProperty = DP.Reg<TreeListView, string>("KeyFieldName");
		public static readonly DependencyProperty ParentFieldNameProperty = DP.Reg<TreeListView, string>("ParentFieldName");
		public static readonly DependencyProperty ChildNodesPathProperty = DP.Reg<TreeListView, string>("ChildNodesPath");
		public static readonly DependencyProperty CheckBoxFieldNameProperty = DP.Reg<TreeListView, string>("CheckBoxFieldName");
		public static readonly DependencyProperty ImageFieldNameProperty = DP.Reg<TreeListView, string>("ImageFieldName");
		public static readonly DependencyProperty ShowCheckboxesProperty = DP.Reg<TreeListView, bool>("ShowCheckboxes");
		public static readonly DependencyProperty ShowNodeImagesProperty = DP.Reg<TreeListView, bool>("ShowNodeImages");
		public static readonly DependencyProperty ShowMRUFilterListInContextMenuProperty = DP.Reg<TreeListView, bool>("ShowMRUFilterListInContextMenu", true);
		public static readonly DependencyProperty TreeDerivationModeProperty = DP.Reg<TreeListView, TreeDerivationMode>("TreeDerivationMode");
		public static readonly DependencyProperty NodeImageSelectorProperty = DP.Reg<TreeListView, TreeListNodeImageSelector>("NodeImageSelector");
		public static readonly DependencyProperty FocusedNodeProperty = DP.TwoWay<TreeListView, TreeListNode>("FocusedNode");

		public bool AutoWidth { get => (bool)GetValue(AutoWidthProperty); set => SetValue(AutoWidthProperty, value); }
		public bool AutoExpandAllNodes { get => (bool)GetValue(AutoExpandAllNodesProperty); set => SetValue(AutoExpandAllNodesProperty, value); }
		public BestFitArea BestFitArea { get => (BestFitArea)GetValue(BestFitAreaProperty); set => SetValue(BestFitAreaProperty, value); }
		public string KeyFieldName { get => (string)GetValue(KeyFieldNameProperty); set => SetValue(KeyFieldNameProperty, value); }
		public string ParentFieldName { get => (string)GetValue(ParentFieldNameProperty); set => SetValue(ParentFieldNameProperty, value); }
		public string ChildNodesPath { get => (string)GetValue(ChildNodesPathProperty); set => SetValue(ChildNodesPathProperty, value); }
		public string CheckBoxFieldName { get => (string)GetValue(CheckBoxFieldNameProperty); set => SetValue(CheckBoxFieldNameProperty, value); }
		public string ImageFieldName { get => (string)GetValue(ImageFieldNameProperty); set => SetValue(ImageFieldNameProperty, value); }
		public bool ShowCheckboxes { get => (bool)GetValue(ShowCheckboxesProperty); set => SetValue(ShowCheckboxesProperty, value); }
		public bool ShowNodeImages { get => (bool)GetValue(ShowNodeImagesProperty); set => SetValue(ShowNodeImagesProperty, value); }
		public bool ShowMRUFilterListInContextMenu { get => (bool)GetValue(ShowMRUFilterListInContextMenuProperty); set => SetValue(ShowMRUFilterListInContextMenuProperty, value); }
		public TreeDerivationMode TreeDerivationMode { get => (TreeDerivationMode)GetValue(TreeDerivationModeProperty); set => SetValue(TreeDerivationModeProperty, value); }
		public TreeListNodeImageSelector NodeImageSelector { get => (TreeListNodeImageSelector)GetValue(NodeImageSelectorProperty); set => SetValue(NodeImageSelectorProperty, value); }
		public TreeListNode FocusedNode { get => (TreeListNode)GetValue(FocusedNodeProperty); set => SetValue(FocusedNodeProperty, value); }

		public event TreeListNodeFilterEventHandler CustomNodeFilter;
		public event TreeListNodeChangedEventHandler NodeChanged;
		public event TreeListNodeEventHandler NodeCheckStateChanged;
		public event TreeListNodeEventHandler NodeExpanded;
		public event TreeListNodeEventHandler NodeCollapsed;
		public event TreeListSelectionChangedEventHandler SelectionChanged;
		public event TreeListCellValueChangedEventHandler TreeListCellValueChanged;

		public TreeListNodeCollection Nodes { get; } = new TreeListNodeCollection();

		IEnumerable<TreeListNode> AllNodes() {
			var iterator = new TreeListNodeIterator(Nodes, true);
			while (iterator.MoveNext()) yield return iterator.Current;
		}

		public void ExpandAllNodes() { foreach (TreeListNode node in Nodes) node.ExpandAll(); }
		public void CollapseAllNodes() { foreach (TreeListNode node in Nodes) node.CollapseAll(); }
		public void ExpandNode(int rowHandle) { TreeListNode node = GetNodeByRowHandle(rowHandle); if (node != null) node.IsExpanded = true; }
		public void CollapseNode(int rowHandle) { TreeListNode node = GetNodeByRowHandle(rowHandle); if (node != null) node.IsExpanded = false; }
		public TreeListNode GetNodeByRowHandle(int rowHandle) { foreach (TreeListNode node in AllNodes()) if (node.RowHandle == rowHandle) return node; return null; }
		public void CheckAllNodes() { foreach (TreeListNode node in AllNodes()) node.IsChecked = true; }
		public void UncheckAllNodes() { foreach (TreeListNode node in AllNodes()) node.IsChecked = false; }
		/// <summary>The value of a field of a node's row.</summary>
		public object GetNodeValue(TreeListNode node, string fieldName) {
			object row = node?.Content;
			if (row == null) return null;
			System.ComponentModel.PropertyDescriptor property = System.ComponentModel.TypeDescriptor.GetProperties(row).Find(fieldName, true);
			return property?.GetValue(row);
		}
		public object GetNodeValue(TreeListNode node, ColumnBase column) { return GetNodeValue(node, column.FieldName); }
		/// <summary>Takes a node out of the tree; with deleteChildren false its children take its place.</summary>
		public void DeleteNode(TreeListNode node, bool deleteChildren) {
			TreeListNodeCollection siblings = node.ParentNode == null ? Nodes : node.ParentNode.Nodes;
			int index = siblings.IndexOf(node);
			if (index < 0) return;
			siblings.RemoveAt(index);
			if (!deleteChildren) foreach (TreeListNode child in new List<TreeListNode>(node.Nodes)) siblings.Insert(index++, child);
		}
		/// <summary>The node whose row holds the key value in the KeyFieldName field.</summary>
		public TreeListNode GetNodeByKeyValue(object keyValue) { foreach (TreeListNode node in AllNodes()) if (Equals(GetNodeValue(node, KeyFieldName), keyValue)) return node; return null; }
		public TreeListNode GetNodeByContent(object content) { foreach (TreeListNode node in AllNodes()) if (Equals(node.Content, content)) return node; return null; }
		public TreeListViewHitInfo CalcHitInfo(DependencyObject d) { return new TreeListViewHitInfo(FocusedNode, FocusedColumn); }
		public TreeListViewHitInfo CalcHitInfo(Point hitTestPoint) { return new TreeListViewHitInfo(FocusedNode, FocusedColumn); }
	}
}
