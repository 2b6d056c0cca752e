/*
 * Defines a tree-list data column backed by ProgressBarProperties, which are built with a
 * parameterless constructor. They are exposed through the typed PropertiesProgressBar accessor,
 * and its name is merged into the base list of design-time hidden names.
 */
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using System.Web.UI.Design;
using System.ComponentModel;
using System.Web.UI;
using DevExpress.Web.ASPxClasses.Internal;
using System.Windows.Forms.Design;
using System.Drawing.Design;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListProgressBarColumn : TreeListEditDataColumn {
		protected override EditPropertiesBase CreateEditProperties() {
			return new ProgressBarProperties();
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListProgressBarColumnPropertiesProgressBar"), NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public ProgressBarProperties PropertiesProgressBar {
			// This is a hard cast, so it throws InvalidCastException if PropertiesEdit holds
			// another properties type instead of returning null.
			get { return (ProgressBarProperties)PropertiesEdit; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesProgressBar" });
		}
	}
}
