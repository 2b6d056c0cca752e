/*
 * Defines a tree-list data column backed by TimeEditProperties, which are created with a
 * parameterless constructor. They are reached through the typed PropertiesTimeEdit accessor, and
 * its name is added to the base list of design-time hidden names.
 */
using DevExpress.Web.ASPxEditors;
using System.Web.UI;
using DevExpress.Web.ASPxClasses.Internal;
using System.ComponentModel;
using System.Web.UI.Design;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using System.Web.UI.WebControls;
using DevExpress.Data.Filtering;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListTimeEditColumn : TreeListEditDataColumn {
		protected override EditPropertiesBase CreateEditProperties() {
			return new TimeEditProperties();
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListTimeEditColumnPropertiesTimeEdit"), NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public TimeEditProperties PropertiesTimeEdit {
			// Throws InvalidCastException rather than returning null when PropertiesEdit holds
			// anything but TimeEditProperties.
			get { return (TimeEditProperties)PropertiesEdit; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesTimeEdit" });
		}
	}
}
