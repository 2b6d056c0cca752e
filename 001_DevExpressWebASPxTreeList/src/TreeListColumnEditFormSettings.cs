/*
 * Holds per-column edit-form layout options in the keyed storage of PropertiesBase, and each
 * option is read back with a fixed default. Every setter compares the new value with the current
 * one. It writes and calls Changed only when they differ, so assigning an equal value raises no
 * change. Assign copies all five options from another instance through those setters.
 */
using System.ComponentModel;
using DevExpress.Web.ASPxClasses;
using DevExpress.Data;
using DevExpress.Utils;
namespace DevExpress.Web.ASPxTreeList {
	public class TreeListColumnEditFormSettings : PropertiesBase {
		public TreeListColumnEditFormSettings(TreeListDataColumn column) : base(column) { }
		/// <summary>
		/// Null when the owner given to the constructor is not a TreeListDataColumn.
		/// </summary>
		protected TreeListDataColumn Column { get { return Owner as TreeListDataColumn; } }
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListColumnEditFormSettingsColumnSpan"), NotifyParentProperty(true), DefaultValue(1)]
		public int ColumnSpan {
			get { return GetIntProperty("ColumnSpan", 1); }
			set {
				// Spans below 1 are clamped before the comparison, so setting 0 or -3 stores 1.
				if (value < 1) value = 1;
				if (value != ColumnSpan) {
					// The middle argument is the default, which matches the getter's fallback of
					// 1.
					SetIntProperty("ColumnSpan", 1, value);
					Changed();
				}
			}
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListColumnEditFormSettingsRowSpan"), NotifyParentProperty(true), DefaultValue(1)]
		public int RowSpan {
			get { return GetIntProperty("RowSpan", 1); }
			set {
				if (value < 1) value = 1;
				if (value != RowSpan) {
					SetIntProperty("RowSpan", 1, value);
					Changed();
				}
			}
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListColumnEditFormSettingsVisible"), NotifyParentProperty(true), DefaultValue(DefaultBoolean.Default)]
		public DevExpress.Utils.DefaultBoolean Visible {
			get { return (DevExpress.Utils.DefaultBoolean)GetEnumProperty("Visible", DefaultBoolean.Default); }
			set {
				if (value != Visible) {
					SetEnumProperty("Visible", DefaultBoolean.Default, value);
					Changed();
				}
			}
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListColumnEditFormSettingsVisibleIndex"), NotifyParentProperty(true), DefaultValue(-1)]
		public int VisibleIndex {
			get { return GetIntProperty("VisibleIndex", -1); }
			// There is no range check here, unlike the spans, so any integer is stored as given.
			set {
				if (value != VisibleIndex) {
					SetIntProperty("VisibleIndex", -1, value);
					Changed();
				}
			}
		}
		[DevExpressWebASPxTreeListLocalizedDescription("TreeListColumnEditFormSettingsCaptionLocation"), NotifyParentProperty(true), DefaultValue(TreeListColumnEditCaptionLocation.Near)]
		public TreeListColumnEditCaptionLocation CaptionLocation {
			get { return (TreeListColumnEditCaptionLocation)GetEnumProperty("CaptionLocation", TreeListColumnEditCaptionLocation.Near); }
			set {
				if (value != CaptionLocation) {
					SetEnumProperty("CaptionLocation", TreeListColumnEditCaptionLocation.Near, value);
					Changed();
				}
			}
		}
		public override void Assign(PropertiesBase source) {
			// Base state is copied first. A source of another PropertiesBase type stops after
			// that.
			base.Assign(source);
			TreeListColumnEditFormSettings sourceTyped = source as TreeListColumnEditFormSettings;
			if(sourceTyped == null) return;
			// Because these go through the setters, the spans are clamped again and Changed can
			// fire once for each differing option.
			ColumnSpan = sourceTyped.ColumnSpan;
			RowSpan = sourceTyped.RowSpan;
			Visible = sourceTyped.Visible;
			VisibleIndex = sourceTyped.VisibleIndex;
			CaptionLocation = sourceTyped.CaptionLocation;
		}
	}
}
