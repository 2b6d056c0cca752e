// Stand-in for DevExpress (DevExpress.Xpf.Grid): a node of the tree list, its child nodes and an iterator over them.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.Utils;

namespace DevExpress.Xpf.Grid {
	public class TreeListNode {
		public TreeListNode() { Nodes = new TreeListNodeCollection(this); }
		public TreeListNode(object content) : this() { Content = content; }

		public object Content { get; set; }
		public TreeListNodeCollection Nodes { get; }
		public TreeListNode ParentNode { get; internal set; }
		public bool IsExpanded { get; set; }
		public bool? IsChecked { get; set; }
		public bool IsCheckBoxEnabled { get; set; } = true;
		public DefaultBoolean IsExpandButtonVisible { get; set; } = DefaultBoolean.Default;
		public int RowHandle { get; set; } = DataControlBase.InvalidRowHandle;
		public object Tag { get; set; }
		public System.Windows.Media.ImageSource Image { get; set; }
		public bool HasChildren => Nodes.Count > 0;
		public int Level => ParentNode == null ? 0 : ParentNode.Level + 1;

		public void ExpandAll() { IsExpanded = true; foreach (TreeListNode node in Nodes) node.ExpandAll(); }
		public void CollapseAll() { IsExpanded = false; foreach (TreeListNode node in Nodes) node.CollapseAll(); }
	}

	public class TreeListNodeCollection : Collection<TreeListNode> {
		readonly TreeListNode owner;
		public TreeListNodeCollection() { }
		public TreeListNodeCollection(TreeListNode owner) { this.owner = owner; }
		protected override void InsertItem(int index, TreeListNode item) { item.ParentNode = owner; base.InsertItem(index, item); }
		protected override void SetItem(int index, TreeListNode item) { item.ParentNode = owner; base.SetItem(index, item); }
	}

	/// <summary>Walks the nodes depth first (each node before its children); with visitAll false it skips the children of collapsed nodes.</summary>
	public class TreeListNodeIterator : IEnumerator<TreeListNode> {
		readonly IEnumerable<TreeListNode> roots;
		readonly bool visitAll;
		IEnumerator<TreeListNode> walk;

		public TreeListNodeIterator(IEnumerable<TreeListNode> nodes, bool visitAll) { roots = nodes; this.visitAll = visitAll; Reset(); }
		public TreeListNodeIterator(IEnumerable<TreeListNode> nodes) : this(nodes, false) { }
		public TreeListNodeIterator(TreeListNode node, bool visitAll) : this(new[] { node }, visitAll) { }

		IEnumerable<TreeListNode> Walk(IEnumerable<TreeListNode> nodes) {
			foreach (TreeListNode node in nodes) {
				yield return node;
				if (visitAll || node.IsExpanded) foreach (TreeListNode child in Walk(node.Nodes)) yield return child;
			}
		}

		public TreeListNode Current => walk.Current;
		object IEnumerator.Current => Current;
		public bool MoveNext() { return walk.MoveNext(); }
		public void Reset() { walk = Walk(roots).GetEnumerator(); }
		public void Dispose() { }
	}
}
