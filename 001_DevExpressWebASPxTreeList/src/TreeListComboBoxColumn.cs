/*
 * Defines a tree-list data column whose editor settings are ComboBoxProperties built with the
 * column as the constructor argument. They are exposed through the typed PropertiesComboBox
 * accessor, which is persisted as an inner markup element.
 */
using System.ComponentModel;
using DevExpress.Web.ASPxClasses;
using DevExpress.Web.ASPxClasses.Internal;
using DevExpress.Web.ASPxEditors;
using System.Web.UI;
using System.Web.UI.Design;
using System.Drawing.Design;
using System.Windows.Forms.Design;
namespace DevExpress.Web.ASPxTreeList {
	public class TreeListComboBoxColumn: TreeListEditDataColumn {
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListComboBoxColumnPropertiesComboBox"), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), NotifyParentProperty(true), Category("Behavior")]
		public ComboBoxProperties PropertiesComboBox {
			// The as cast gives null, not an exception, if PropertiesEdit holds another type.
			get { return PropertiesEdit as ComboBoxProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Adds PropertiesComboBox to the names the base class already reports.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesComboBox" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new ComboBoxProperties(this);
		}
	}
}
