/*
 * Defines a tree-list data column whose editor settings are MemoProperties, created with the
 * column as the constructor argument. They are exposed through the typed PropertiesMemo accessor
 * as an inner markup element.
 */
using System.Web.UI;
using System.ComponentModel;
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using DevExpress.Web.ASPxClasses.Internal;
using System.Drawing.Design;
using System.Web.UI.WebControls;
using System.Windows.Forms.Design;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListMemoColumn: TreeListEditDataColumn {
		[NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DevExpressWebASPxTreeListLocalizedDescription("TreeListMemoColumnPropertiesMemo"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public MemoProperties PropertiesMemo {
			// Returns null, not an exception, when PropertiesEdit is another properties type.
			get { return PropertiesEdit as MemoProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Adds PropertiesMemo to the names returned by the base class.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesMemo" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new MemoProperties(this);
		}
	}
}
