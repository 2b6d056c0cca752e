/*
 * Defines a tree list's command column with its buttons, the public node collection, and three
 * internal node kinds. The command column creates its five fixed buttons and its custom-button
 * collection in its constructor and keeps them for its whole life. Assign copies these children in
 * place, and GetStateManagedObjects adds them to the column's view-state tracking. Custom buttons
 * and their collection report changes back to the owning column's OnColumnChanged through the
 * collection's Column reference. The node collection exposes read-only access, while mutation is
 * limited to internal callers. Root and new nodes are keyed by shared static marker objects
 * instead of data keys.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Design;
using System.ComponentModel;
using System.Drawing;
using System.Security.Permissions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DevExpress.Web.ASPxClasses.Internal;

namespace DevExpress.Web.ASPxTreeList {
	#region TreeListCommandColumn
	public class TreeListCommandColumn : TreeListColumn {
		TreeListCommandColumnButton editButton, newButton, deleteButton, updateButton, cancelButton;
		TreeListCommandColumnCustomButtonCollection customButtons;
		public TreeListCommandColumn()
			: this(String.Empty) {
		}
		/// <summary>
		/// Every fixed button gets this column as its owner. Update and Cancel use subclasses whose
		/// Visible defaults to true, while Edit, New and Delete default to false. The button fields
		/// have no setters, so these instances are the only ones the column ever holds.
		/// </summary>
		public TreeListCommandColumn(string caption) {
			this.editButton = new TreeListCommandColumnButton(this, TreeListCommandColumnButtonType.Edit);
			this.newButton = new TreeListCommandColumnButton(this, TreeListCommandColumnButtonType.New);
			this.deleteButton = new TreeListCommandColumnButton(this, TreeListCommandColumnButtonType.Delete);
			this.updateButton = new TreeListCommandColumnUpdateButton(this);
			this.cancelButton = new TreeListCommandColumnCancelButton(this);
			this.Caption = caption;
			this.customButtons = new TreeListCommandColumnCustomButtonCollection(this);
		}
		[
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnEditButton"),
		Category("Buttons"),
		NotifyParentProperty(true),
		PersistenceMode(PersistenceMode.InnerProperty),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		AutoFormatDisable
		]
		public TreeListCommandColumnButton EditButton { get { return this.editButton; } }
		[
		NotifyParentProperty(true),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnNewButton"),
		Category("Buttons"),
		PersistenceMode(PersistenceMode.InnerProperty),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		AutoFormatDisable
		]
		public TreeListCommandColumnButton NewButton { get { return this.newButton; } }
		[
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnDeleteButton"),
		Category("Buttons"),
		NotifyParentProperty(true),
		PersistenceMode(PersistenceMode.InnerProperty),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		AutoFormatDisable
		]
		public TreeListCommandColumnButton DeleteButton { get { return this.deleteButton; } }
		[
		NotifyParentProperty(true),
		Category("Buttons"),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnUpdateButton"),
		PersistenceMode(PersistenceMode.InnerProperty),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		AutoFormatDisable
	]
		public TreeListCommandColumnButton UpdateButton { get { return this.updateButton; } }
		[NotifyParentProperty(true),
		Category("Buttons"),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCancelButton"),
		PersistenceMode(PersistenceMode.InnerProperty),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		AutoFormatDisable
		]
		public TreeListCommandColumnButton CancelButton { get { return this.cancelButton; } }
		[
		DefaultValue(ButtonType.Link),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnButtonType"),
		Category("Buttons"),
		NotifyParentProperty(true),
		AutoFormatDisable
		]
		public ButtonType ButtonType {
			// The value is kept in the property bag under "ButtonType" and reads as Link when
			// unset. The setter compares first, so OnColumnChanged fires only on a real change.
			get { return (ButtonType)GetEnumProperty("ButtonType", ButtonType.Link); }
			set {
				if(this.ButtonType != value) {
					SetEnumProperty("ButtonType", ButtonType.Link, value);
					OnColumnChanged();
				}
			}
		}
		[
		DefaultValue(false),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnShowNewButtonInHeader"),
		Category("Buttons"),
		NotifyParentProperty(true),
		AutoFormatDisable
		]
		public bool ShowNewButtonInHeader {
			get { return GetBoolProperty("ShowNewButtonInHeader", false); }
			set {
				if(this.ShowNewButtonInHeader != value) {
					SetBoolProperty("ShowNewButtonInHeader", false, value);
					OnColumnChanged();
				}
			}
		}
		[
		NotifyParentProperty(true),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCustomButtons"),
		Category("Buttons"),
		MergableProperty(false),
		PersistenceMode(PersistenceMode.InnerProperty),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		AutoFormatDisable,
		TypeConverter(typeof(DevExpress.Utils.Design.UniversalCollectionTypeConverter))
		]
		public TreeListCommandColumnCustomButtonCollection CustomButtons { get { return this.customButtons; } }
		/// <summary>
		/// Base state is copied first. If the source is not a command column, only that base state
		/// is taken. Buttons and custom buttons are assigned into the existing instances rather
		/// than replaced. Setting ShowNewButtonInHeader and ButtonType goes through their setters,
		/// so each differing value raises OnColumnChanged.
		/// </summary>
		public override void Assign(DevExpress.Web.ASPxClasses.CollectionItem source) {
			base.Assign(source);
			TreeListCommandColumn src = source as TreeListCommandColumn;
			if(src == null) return;
			this.EditButton.Assign(src.EditButton);
			this.NewButton.Assign(src.NewButton);
			this.DeleteButton.Assign(src.DeleteButton);
			this.UpdateButton.Assign(src.UpdateButton);
			this.CancelButton.Assign(src.CancelButton);
			this.ShowNewButtonInHeader = src.ShowNewButtonInHeader;
			this.ButtonType = src.ButtonType;
			this.CustomButtons.Assign(src.CustomButtons);
		}
		/// <summary>
		/// The buttons and custom-button collection are merged with the base objects, so their view
		/// state is tracked together with the column's own. A new child that holds state must be
		/// added here to be included.
		/// </summary>
		protected override IStateManager[] GetStateManagedObjects() {
			return ViewStateUtils.GetMergedStateManagedObjects(base.GetStateManagedObjects(),
				this.EditButton, this.NewButton, this.DeleteButton, this.UpdateButton, this.CancelButton, this.CustomButtons);
		}
		/// <summary>
		/// A null or empty Caption falls back to "#". For example, the parameterless constructor
		/// passes String.Empty, so the column reports "#".
		/// </summary>
		protected internal override string GetCaption() {
			if(!String.IsNullOrEmpty(this.Caption)) return this.Caption;
			return "#";
		}
	}
	#endregion
	#region TreeListCommandColumnButton
	public class TreeListCommandColumnButton : DevExpress.Web.ASPxClasses.PropertiesBase {
		TreeListCommandColumnButtonType type;
		DevExpress.Web.ASPxClasses.ImageProperties image;
		/// <summary>
		/// The button type is fixed here and has no setter. The image properties are created with
		/// the column, not the button, as their owner.
		/// </summary>
		public TreeListCommandColumnButton(TreeListCommandColumn column, TreeListCommandColumnButtonType type)
			: base(column) {
			this.type = type;
			this.image = new DevExpress.Web.ASPxClasses.ImageProperties(column);
		}
		[
		Browsable(false),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public TreeListCommandColumnButtonType Type { get { return this.type; } }
		[
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnButtonImage"),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		Category("Appearance"),
		NotifyParentProperty(true),
		PersistenceMode(PersistenceMode.InnerProperty)
		]
		public DevExpress.Web.ASPxClasses.ImageProperties Image { get { return this.image; } }
		[
		DefaultValue(""),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnButtonText"),
		Category("Appearance"),
		NotifyParentProperty(true),
		Localizable(true)
		]
		public string Text {
			get { return GetStringProperty("Text", String.Empty); }
			set {
				if(this.Text != value) {
					SetStringProperty("Text", String.Empty, value);
					Changed();
				}
			}
		}
		[
		DefaultValue(false),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnButtonVisible"),
		Category("Appearance"),
		NotifyParentProperty(true),
		]
		public virtual bool Visible {
			// The default is false for Edit, New and Delete. Update and Cancel override this
			// property with a default of true under the same "Visible" key.
			get { return GetBoolProperty("Visible", false); }
			set {
				if(this.Visible != value) {
					SetBoolProperty("Visible", false, value);
					Changed();
				}
			}
		}

		/// <summary>
		/// Yields null when the owner is not a command column.
		/// </summary>
		protected TreeListCommandColumn Column { get { return Owner as TreeListCommandColumn; } }

		/// <summary>
		/// Type is not copied, so a button keeps the type it was constructed with. Visible is set
		/// through the virtual property, so an Update or Cancel target applies its own default of
		/// true.
		/// </summary>
		public override void Assign(DevExpress.Web.ASPxClasses.PropertiesBase source) {
			base.Assign(source);
			TreeListCommandColumnButton src = source as TreeListCommandColumnButton;
			if(src == null) return;
			this.Image.Assign(src.Image);
			this.Visible = src.Visible;
			this.Text = src.Text;
		}
		protected override IStateManager[] GetStateManagedObjects() {
			return ViewStateUtils.GetMergedStateManagedObjects(base.GetStateManagedObjects(), this.Image);
		}
		public override string ToString() {
			return string.Empty;
		}
	}
	public class TreeListCommandColumnUpdateButton : TreeListCommandColumnButton {
		public TreeListCommandColumnUpdateButton(TreeListCommandColumn column)
			: base(column, TreeListCommandColumnButtonType.Update) {
		}
		[
		DefaultValue(true),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnUpdateButtonVisible"),
		Category("Appearance"),
		NotifyParentProperty(true)
		]
		public override bool Visible {
			get { return GetBoolProperty("Visible", true); }
			set {
				if(this.Visible != value) {
					SetBoolProperty("Visible", true, value);
					Changed();
				}
			}
		}
	}
	public class TreeListCommandColumnCancelButton : TreeListCommandColumnButton {
		public TreeListCommandColumnCancelButton(TreeListCommandColumn column)
			: base(column, TreeListCommandColumnButtonType.Cancel) {
		}
		[
		DefaultValue(true),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCancelButtonVisible"),
		Category("Appearance"),
		NotifyParentProperty(true)
		]
		public override bool Visible {
			get { return GetBoolProperty("Visible", true); }
			set {
				if(this.Visible != value) {
					SetBoolProperty("Visible", true, value);
					Changed();
				}
			}
		}
	}
	#endregion
	#region TreeListCommandColumnCustomButton
	/// <summary>
	/// Unlike the fixed buttons, a custom button owns its image properties itself. It reports
	/// changes only through the collection it sits in.
	/// </summary>
	public class TreeListCommandColumnCustomButton : DevExpress.Web.ASPxClasses.CollectionItem {
		DevExpress.Web.ASPxClasses.ImageProperties image;
		public TreeListCommandColumnCustomButton() {
			this.image = new DevExpress.Web.ASPxClasses.ImageProperties(this);
		}
		[
		DefaultValue(TreeListCustomButtonVisibility.BrowsableNode),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCustomButtonVisibility"),
		Category("Appearance"),
		NotifyParentProperty(true)
		]
		public TreeListCustomButtonVisibility Visibility {
			get { return (TreeListCustomButtonVisibility)GetEnumProperty("Visibility", TreeListCustomButtonVisibility.BrowsableNode); }
			set {
				if(this.Visibility != value) {
					SetEnumProperty("Visibility", TreeListCustomButtonVisibility.BrowsableNode, value);
					Changed();
				}
			}
		}
		[
		DefaultValue(""),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCustomButtonText"),
		Category("Appearance"),
		NotifyParentProperty(true),
		Localizable(true)
		]
		public string Text {
			get { return GetStringProperty("Text", String.Empty); }
			set {
				if(this.Text != value) {
					SetStringProperty("Text", String.Empty, value);
					Changed();
				}
			}
		}
		[
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCustomButtonImage"),
		Category("Appearance"),
		NotifyParentProperty(true),
		PersistenceMode(PersistenceMode.InnerProperty)
		]
		public DevExpress.Web.ASPxClasses.ImageProperties Image { get { return this.image; } }
		/// <summary>
		/// The result depends on whether the row is being edited. Hidden always yields false.
		/// EditableNode yields true only on an edit row. BrowsableNode, the default, yields true
		/// only on a non-edit row. Any other value yields true on both kinds of row.
		/// </summary>
		protected internal bool IsVisible(bool isEditRow) {
			switch(this.Visibility) {
				case TreeListCustomButtonVisibility.Hidden: return false;
				case TreeListCustomButtonVisibility.EditableNode: return isEditRow;
				case TreeListCustomButtonVisibility.BrowsableNode: return !isEditRow;
				default: return true;
			}
		}
		[
		DefaultValue(""),
		DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCustomButtonID"),
		Category("Behavior"),
		NotifyParentProperty(true),
		Localizable(false)
		]
		public string ID {
			get { return GetStringProperty("ID", String.Empty); }
			set {
				if(this.ID != value) {
					SetStringProperty("ID", String.Empty, value);
					Changed();
				}
			}
		}
		protected override IStateManager[] GetStateManagedObjects() {
			return ViewStateUtils.GetMergedStateManagedObjects(base.GetStateManagedObjects(), this.Image);
		}
		public override void Assign(DevExpress.Web.ASPxClasses.CollectionItem source) {
			base.Assign(source);
			TreeListCommandColumnCustomButton src = source as TreeListCommandColumnCustomButton;
			if(src == null) return;
			this.Visibility = src.Visibility;
			this.Text = src.Text;
			this.ID = src.ID;
			this.Image.Assign(src.Image);
		}
		/// <summary>
		/// If the button is not in a command-column custom-button collection, for example before it
		/// is added, the change is not propagated to any column.
		/// </summary>
		void Changed() {
			TreeListCommandColumnCustomButtonCollection col = this.Collection as TreeListCommandColumnCustomButtonCollection;
			if(col != null) col.Column.OnColumnChanged();
		}
		/// <summary>
		/// When ID is null or empty, Text serves as the identifier. For example, ID "" and Text
		/// "Copy" gives "Copy". If both are empty, the empty ID comes back.
		/// </summary>
		protected internal string GetID() {
			if(!String.IsNullOrEmpty(this.ID)) return this.ID;
			return this.Text;
		}
		/// <summary>
		/// This mirrors GetID: an empty Text falls back to ID. With ID "copy" and Text "", both
		/// GetText and GetID return "copy".
		/// </summary>
		protected internal string GetText() {
			if(!String.IsNullOrEmpty(this.Text)) return this.Text;
			return this.ID;
		}
	}
	#endregion
	#region TreeListCommandColumnCustomButtonCollection
	public class TreeListCommandColumnCustomButtonCollection : DevExpress.Web.ASPxClasses.Collection<TreeListCommandColumnCustomButton> {
		TreeListCommandColumn column;
		/// <summary>
		/// The column is stored without a null check, and OnChanged dereferences it. The command
		/// column passes itself here.
		/// </summary>
		public TreeListCommandColumnCustomButtonCollection(TreeListCommandColumn column) {
			this.column = column;
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListCommandColumnCustomButtonCollectionColumn")]
		public TreeListCommandColumn Column { get { return this.column; } }

		public override string ToString() {
			return String.Empty;
		}
		/// <summary>
		/// Collection-level changes, such as adding or removing buttons, are forwarded to the
		/// owning column after the base handling.
		/// </summary>
		protected override void OnChanged() {
			base.OnChanged();
			Column.OnColumnChanged();
		}
	}
	#endregion
	#region TreeListNodeCollection
	/// <summary>
	/// Outside code can only enumerate, count and index. Clear, Add, Remove and Sort are limited to
	/// internal and derived callers.
	/// </summary>
	public class TreeListNodeCollection : System.Collections.IEnumerable {
		List<TreeListNode> innerList;
		internal TreeListNodeCollection() {
			this.innerList = new List<TreeListNode>();
		}
		protected List<TreeListNode> InnerList { get { return this.innerList; } }
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListNodeCollectionCount")]
		public int Count { get { return InnerList.Count; } }
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListNodeCollectionItem")]
		public TreeListNode this[int index] { get { return InnerList[index]; } }

		#region IEnumerable Members
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
			return InnerList.GetEnumerator();
		}
		#endregion
		protected internal void Clear() {
			this.InnerList.Clear();
		}
		protected internal void Add(TreeListNode node) {
			// Duplicates are not rejected, so the same node can be added twice.
			this.InnerList.Add(node);
		}
		protected internal void Remove(TreeListNode node) {
			// List.Remove drops only the first match and does nothing when the node is absent.
			this.InnerList.Remove(node);
		}
		protected internal void Sort(IComparer<TreeListNode> comparer) {
			// List.Sort is not stable, so nodes the comparer treats as equal may change their
			// relative order.
			this.InnerList.Sort(comparer);
		}
	}
	#endregion
}
namespace DevExpress.Web.ASPxTreeList.Internal {
	#region TreeListRootNode
	public class TreeListRootNode : TreeListNode {
		/// <summary>
		/// This is one shared object used as the root's key. It can be recognised by reference and
		/// cannot collide with any data key.
		/// </summary>
		internal static readonly object RootNodeMarker = new object();
		internal TreeListRootNode(IWebTreeListData treeListData)
			: base(RootNodeMarker, treeListData) {
		}
		/// <summary>
		/// The root always reports itself as expanded, and assignments are ignored.
		/// </summary>
		public override bool Expanded { 
			get { return true; }
			set { }
		}
		/// <summary>
		/// The root has no data row, so every field reads as null.
		/// </summary>
		public override object GetValue(string fieldName) {
			return null;
		}
	}
	#endregion
	#region TreeListVirtualNode
	public class TreeListVirtualNode : TreeListNode {
		object nodeObject;
		bool isLeaf;
		/// <summary>
		/// The leaf flag is fixed at construction. The node object can be replaced later through
		/// NodeObject.
		/// </summary>
		public TreeListVirtualNode(object keyObject, IWebTreeListData treeListData, object nodeObject, bool isLeaf)
			: base(keyObject, treeListData) {
			this.nodeObject = nodeObject;
			this.isLeaf = isLeaf;
		}
		protected internal object NodeObject { get { return nodeObject; } set { nodeObject = value; } }
		protected internal bool IsLeaf { get { return isLeaf; } }
	}
	#endregion
	#region TreeListNewNode
	public class TreeListNewNode : TreeListNode {
		/// <summary>
		/// Every new node uses this same marker as its key, so all new nodes share one key value.
		/// </summary>
		internal static readonly object NewNodeMarker = new object();
		public TreeListNewNode(IWebTreeListData data)
			: base(NewNodeMarker, data) {
			// The new node starts with an unbound data item built from the tree list data. It has
			// no row from the bound source.
			this.DataItemInternal = new TreeListUnboundNodeDataItem(data);
		}
		/// <summary>
		/// A node being added can never be selected. Assignments are ignored.
		/// </summary>
		public override bool AllowSelect {
			get { return false; }
			set { }
		}
	}
	#endregion
}
