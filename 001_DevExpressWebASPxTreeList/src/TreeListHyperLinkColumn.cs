/*
 * Defines a tree-list data column whose cells use HyperLinkProperties, constructed with the column
 * as argument. They are reached through the typed PropertiesHyperLink accessor, which is persisted
 * as a nested markup element.
 */
using System.Web.UI;
using System.ComponentModel;
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using DevExpress.Web.ASPxClasses.Internal;
using System.Drawing.Design;
using System.Web.UI.WebControls;
using System.Windows.Forms.Design;
using DevExpress.Data.Filtering;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListHyperLinkColumn: TreeListEditDataColumn {
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListHyperLinkColumnPropertiesHyperLink"), NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public HyperLinkProperties PropertiesHyperLink {
			// If PropertiesEdit is some other properties type, this returns null rather than
			// throwing.
			get { return PropertiesEdit as HyperLinkProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Merges PropertiesHyperLink into the base class's design-time hidden names.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesHyperLink" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new HyperLinkProperties(this);
		}
	}
}
