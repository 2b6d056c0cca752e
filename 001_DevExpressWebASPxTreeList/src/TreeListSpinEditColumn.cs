using System.ComponentModel;
using System.Web.UI;
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using DevExpress.Web.ASPxClasses.Internal;
using DevExpress.Data.Filtering;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListSpinEditColumn: TreeListEditDataColumn {
		/// <summary>
		/// Defines a tree-list data column that builds SpinEditProperties with itself as the
		/// constructor argument. It exposes them through the typed PropertiesSpinEdit accessor,
		/// which is serialized by content.
		/// </summary>
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListSpinEditColumnPropertiesSpinEdit"),  NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public SpinEditProperties PropertiesSpinEdit {
			// Gives null, not an exception, if PropertiesEdit is not SpinEditProperties.
			get { return PropertiesEdit as SpinEditProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Appends PropertiesSpinEdit to the base class's hidden names.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesSpinEdit" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new SpinEditProperties(this);
		}
	}
}
