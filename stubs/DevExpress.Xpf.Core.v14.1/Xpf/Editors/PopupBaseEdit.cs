// Stand-in for DevExpress (DevExpress.Xpf.Editors): the button and popup editors.
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.Editors {
	public partial class ButtonEdit : TextEdit {
		public static readonly DependencyProperty IsTextEditableProperty = DP.Reg<ButtonEdit, bool>("IsTextEditable", true);

		public bool IsTextEditable { get => (bool)GetValue(IsTextEditableProperty); set => SetValue(IsTextEditableProperty, value); }
	}

	public partial class PopupBaseEdit : ButtonEdit {
		public static readonly DependencyProperty IsPopupOpenProperty = DP.TwoWay<PopupBaseEdit, bool>("IsPopupOpen", false,
			(d, e) => { if (!(bool)e.NewValue) ((PopupBaseEdit)d).OnPopupClosed(); });
		public static readonly DependencyProperty ShowSizeGripProperty = DP.Reg<PopupBaseEdit, bool>("ShowSizeGrip", true);
		public static readonly DependencyProperty PopupWidthProperty = DP.Reg<PopupBaseEdit, double>("PopupWidth", double.NaN);
		public static readonly DependencyProperty PopupMinWidthProperty = DP.Reg<PopupBaseEdit, double>("PopupMinWidth");
		public static readonly DependencyProperty PopupMaxHeightProperty = DP.Reg<PopupBaseEdit, double>("PopupMaxHeight", double.PositiveInfinity);
		public static readonly DependencyProperty PopupContentTemplateProperty = DP.Reg<PopupBaseEdit, ControlTemplate>("PopupContentTemplate");

		public event ClosingPopupEventHandler PopupClosing;
		public event ClosePopupEventHandler PopupClosed;

		public bool IsPopupOpen { get => (bool)GetValue(IsPopupOpenProperty); set => SetValue(IsPopupOpenProperty, value); }
		public bool ShowSizeGrip { get => (bool)GetValue(ShowSizeGripProperty); set => SetValue(ShowSizeGripProperty, value); }
		public double PopupWidth { get => (double)GetValue(PopupWidthProperty); set => SetValue(PopupWidthProperty, value); }
		public double PopupMinWidth { get => (double)GetValue(PopupMinWidthProperty); set => SetValue(PopupMinWidthProperty, value); }
		public double PopupMaxHeight { get => (double)GetValue(PopupMaxHeightProperty); set => SetValue(PopupMaxHeightProperty, value); }
		public ControlTemplate PopupContentTemplate { get => (ControlTemplate)GetValue(PopupContentTemplateProperty); set => SetValue(PopupContentTemplateProperty, value); }

		void OnPopupClosed() {
			var closing = new ClosingPopupEventArgs(PopupCloseMode.Normal, EditValue);
			PopupClosing?.Invoke(this, closing);
			if (closing.Cancel) { IsPopupOpen = true; return; }
			PopupClosed?.Invoke(this, new ClosePopupEventArgs(PopupCloseMode.Normal, EditValue));
		}

		public void ShowPopup() { IsPopupOpen = true; }
		public void ClosePopup() { IsPopupOpen = false; }
	}
}
