/*
 * Defines a tree-list data column that builds ButtonEditProperties with the column passed to their
 * constructor. It exposes them through a typed PropertiesButtonEdit accessor that is persisted as
 * an inner markup element.
 */
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using System.Web.UI.Design;
using System.Drawing.Design;
using System.ComponentModel;
using System.Web.UI;
using System.Security.Permissions;
using System.Web.UI.WebControls;
using System.Windows.Forms.Design;
using DevExpress.Web.ASPxClasses.Internal;
using DevExpress.Data.Filtering;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListButtonEditColumn: TreeListEditDataColumn {
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListButtonEditColumnPropertiesButtonEdit"), NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public ButtonEditProperties PropertiesButtonEdit {
			// Uses as, so it yields null instead of throwing when PropertiesEdit is not
			// ButtonEditProperties.
			get { return PropertiesEdit as ButtonEditProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Appends the typed accessor's name to the names the base class returns.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesButtonEdit" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new ButtonEditProperties(this);
		}
	}
}
