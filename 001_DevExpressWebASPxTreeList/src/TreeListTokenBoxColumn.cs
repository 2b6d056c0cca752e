/*
 * Defines a tree-list data column whose editor settings are TokenBoxProperties, built with the
 * column as the constructor argument. They are exposed through the typed PropertiesTokenBox
 * accessor, which is persisted as an inner markup element.
 */
using System.ComponentModel;
using System.Web.UI;
using DevExpress.Web.ASPxEditors;
using DevExpress.Web.ASPxClasses;
using DevExpress.Web.ASPxClasses.Internal;
using DevExpress.Data;
using DevExpress.Data.Filtering;

namespace DevExpress.Web.ASPxTreeList {
	public class TreeListTokenBoxColumn : TreeListEditDataColumn {
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListTokenBoxColumnPropertiesTokenBox"), PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), NotifyParentProperty(true), Category("Behavior")]
		public TokenBoxProperties PropertiesTokenBox {
			// The as cast yields null instead of throwing for any other properties type.
			get { return PropertiesEdit as TokenBoxProperties; }
		}
		protected override string[] GetDesignTimeHiddenPropertyNames() {
			// Merges PropertiesTokenBox into the base design-time hidden names.
			return DataUtils.MergeStringArrays(base.GetDesignTimeHiddenPropertyNames(), 
				new string[] { "PropertiesTokenBox" });
		}
		protected override EditPropertiesBase CreateEditProperties() {
			return new TokenBoxProperties(this);
		}
	}
}
