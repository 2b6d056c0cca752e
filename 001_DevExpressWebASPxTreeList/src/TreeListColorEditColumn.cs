/*
 * Defines a tree-list data column backed by ColorEditProperties, which are built with a
 * parameterless constructor. They are exposed through the typed PropertiesColorEdit accessor.
 */
using DevExpress.Web.ASPxEditors;
using System.ComponentModel;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using System.Web.UI;
using DevExpress.Web.ASPxClasses.Internal;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListColorEditColumn : TreeListEditDataColumn {
		protected override EditPropertiesBase CreateEditProperties() {
			return new ColorEditProperties();
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListColorEditColumnPropertiesColorEdit"), NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public ColorEditProperties PropertiesColorEdit {
			// This is a hard cast, so an InvalidCastException results if PropertiesEdit holds
			// anything but ColorEditProperties.
			get { return (ColorEditProperties)PropertiesEdit; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Merges this accessor's name into the names returned by the base implementation.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesColorEdit" });
		}
	}
}
