/*
 * Defines a tree-list data column that creates DropDownEditProperties, passing itself to their
 * constructor. It exposes them through a typed PropertiesDropDownEdit accessor that is serialized
 * by content.
 */
using System.ComponentModel;
using System.Web.UI;
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using DevExpress.Web.ASPxClasses.Internal;
using DevExpress.Data.Filtering;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListDropDownEditColumn: TreeListEditDataColumn {
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListDropDownEditColumnPropertiesDropDownEdit"),  NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public DropDownEditProperties PropertiesDropDownEdit {
			// Yields null instead of throwing when PropertiesEdit is not DropDownEditProperties.
			get { return PropertiesEdit as DropDownEditProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Extends the base list of hidden names with the typed accessor's name.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesDropDownEdit" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new DropDownEditProperties(this);
		}
	}
}
