// Stand-in for DevExpress (DevExpress.Xpf.Editors): the template of the area under a popup's content, where 024's
// cheque request puts the button that adds a professional to the case associates' lookup.
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.Editors {
	public partial class PopupBaseEdit {
		public static readonly DependencyProperty PopupBottomAreaTemplateProperty = DP.Reg<PopupBaseEdit, ControlTemplate>("PopupBottomAreaTemplate");

		public ControlTemplate PopupBottomAreaTemplate { get => (ControlTemplate)GetValue(PopupBottomAreaTemplateProperty); set => SetValue(PopupBottomAreaTemplateProperty, value); }
	}
}
