/*
 * Defines a tree-list data column that edits through a BinaryImageEditProperties object and cannot
 * be sorted. AllowSort, SortOrder and SortIndex return fixed values and ignore any assignment. The
 * typed PropertiesBinaryImage accessor casts the inherited PropertiesEdit. Its name is merged into
 * the base list of design-time hidden property names.
 */
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using System.Web.UI;
using System.ComponentModel;
using System.Windows.Forms.Design;
using System.Drawing.Design;
using DevExpress.Web.ASPxClasses.Internal;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListBinaryImageColumn : TreeListEditDataColumn {
		protected override EditPropertiesBase CreateEditProperties() {
			return new BinaryImageEditProperties();
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListBinaryImageColumnPropertiesBinaryImage"), NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("Behavior")]
		public BinaryImageEditProperties PropertiesBinaryImage {
			// This is a direct cast, so it throws InvalidCastException instead of returning null
			// when PropertiesEdit holds another properties type.
			get { return (BinaryImageEditProperties)(PropertiesEdit); }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesBinaryImage" });
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListBinaryImageColumnAllowSort"), ReadOnly(true), DefaultValue(DevExpress.Utils.DefaultBoolean.False)]
		public override DevExpress.Utils.DefaultBoolean AllowSort {
			// The setters here are empty, so sort settings from markup or code are silently
			// dropped. The DefaultValue attributes match the constants, so designers treat them as
			// defaults.
			get { return DevExpress.Utils.DefaultBoolean.False; }
			set { }
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListBinaryImageColumnSortOrder"), ReadOnly(true), DefaultValue(DevExpress.Data.ColumnSortOrder.None)]
		public override DevExpress.Data.ColumnSortOrder SortOrder {
			get { return DevExpress.Data.ColumnSortOrder.None; }
			set { }
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListBinaryImageColumnSortIndex"), ReadOnly(true), DefaultValue(-1)]
		public override int SortIndex {
			get { return -1; }
			set { }
		}
	}
}
