/*
 * Defines a tree-list data column that edits through ImageEditProperties and has sorting
 * permanently off. AllowSort, SortOrder and SortIndex return constants and discard writes. The
 * typed PropertiesImage accessor casts the inherited PropertiesEdit, and its name joins the base
 * design-time hidden list.
 */
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using System.Web.UI;
using System.ComponentModel;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using DevExpress.Web.ASPxClasses.Internal;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListImageColumn: TreeListEditDataColumn {
		protected override EditPropertiesBase CreateEditProperties() {
			return new ImageEditProperties();
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListImageColumnPropertiesImage"), NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public ImageEditProperties PropertiesImage {
			// A direct cast, which throws InvalidCastException if PropertiesEdit is not
			// ImageEditProperties.
			get { return (ImageEditProperties)(PropertiesEdit); }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesImage" });
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListImageColumnAllowSort"), ReadOnly(true), DefaultValue(DevExpress.Utils.DefaultBoolean.False)]
		public override DevExpress.Utils.DefaultBoolean AllowSort {
			// Any value assigned to the setters here is discarded, so sorting cannot be turned on
			// from markup or code.
			get { return DevExpress.Utils.DefaultBoolean.False; }
			set { }
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListImageColumnSortOrder"), ReadOnly(true), DefaultValue(DevExpress.Data.ColumnSortOrder.None)]
		public override DevExpress.Data.ColumnSortOrder SortOrder {
			get { return DevExpress.Data.ColumnSortOrder.None; }
			set { }
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListImageColumnSortIndex"), ReadOnly(true), DefaultValue(-1)]
		public override int SortIndex {
			get { return -1; }
			set { }
		}
	}
}
