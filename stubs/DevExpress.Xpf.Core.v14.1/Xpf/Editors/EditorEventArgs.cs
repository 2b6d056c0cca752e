// Stand-in for DevExpress (DevExpress.Xpf.Editors): the event data and enums of the editors.
using System.Windows;

namespace DevExpress.Xpf.Editors {
	public delegate void EditValueChangedEventHandler(object sender, EditValueChangedEventArgs e);
	public delegate void EditValueChangingEventHandler(object sender, EditValueChangingEventArgs e);
	public delegate void ClosePopupEventHandler(object sender, ClosePopupEventArgs e);

	public class EditValueChangedEventArgs : RoutedEventArgs {
		public EditValueChangedEventArgs(object oldValue, object newValue) { OldValue = oldValue; NewValue = newValue; }
		public object OldValue { get; }
		public object NewValue { get; }
	}

	public class EditValueChangingEventArgs : EditValueChangedEventArgs {
		public EditValueChangingEventArgs(object oldValue, object newValue) : base(oldValue, newValue) { }
		public bool IsCancel { get; set; }
		public bool Handled { get; set; }
	}

	public enum PopupCloseMode { Normal, Cancel }

	public class ClosePopupEventArgs : RoutedEventArgs {
		public ClosePopupEventArgs(PopupCloseMode closeMode, object editValue) { CloseMode = closeMode; EditValue = editValue; }
		public PopupCloseMode CloseMode { get; }
		public object EditValue { get; set; }
	}

	public delegate void ClosingPopupEventHandler(object sender, ClosingPopupEventArgs e);

	public class ClosingPopupEventArgs : ClosePopupEventArgs {
		public ClosingPopupEventArgs(PopupCloseMode closeMode, object editValue) : base(closeMode, editValue) { }
		public bool Cancel { get; set; }
	}

	public enum MaskType { None, DateTime, DateTimeAdvancingCaret, Numeric, RegEx, Regular, Simple }
	public enum SelectionOnFocus { Default, SelectAll, CaretToBeginning, CaretToEnd }
	public enum EditorShowMode { Default, MouseDown, MouseDownFocused, MouseUp, MouseUpFocused }
}
