/*
 * Defines a tree-list data column whose editor settings are CheckBoxProperties, created with the
 * column as the constructor argument. They are exposed through the typed PropertiesCheckEdit
 * accessor.
 */
using System.ComponentModel;
using System.Web.UI;
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using DevExpress.Web.ASPxClasses.Internal;
using System.Drawing.Design;
using System.Web.UI.WebControls;
using System.Windows.Forms.Design;
using DevExpress.Data.Filtering;
namespace DevExpress.Web.ASPxTreeList {
	public class TreeListCheckColumn: TreeListEditDataColumn {
		[NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DevExpressWebASPxTreeListLocalizedDescription("TreeListCheckColumnPropertiesCheckEdit"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public CheckBoxProperties PropertiesCheckEdit {
			// Returns null rather than throwing when PropertiesEdit is some other properties type.
			get { return PropertiesEdit as CheckBoxProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Adds PropertiesCheckEdit to the base class's design-time hidden names.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesCheckEdit" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new CheckBoxProperties(this);
		}
	}
}
