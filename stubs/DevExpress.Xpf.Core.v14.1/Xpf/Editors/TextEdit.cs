// Stand-in for DevExpress (DevExpress.Xpf.Editors): the text editors; Text mirrors the edit value as a plain text box would.
using System;
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.Editors {
	public class TextEditBase : BaseEdit {
		public static readonly DependencyProperty TextProperty = DP.TwoWay<TextEditBase, string>("Text", string.Empty,
			(d, e) => ((TextEditBase)d).OnTextChanged((string)e.NewValue));
		public static readonly DependencyProperty NullTextProperty = DP.Reg<TextEditBase, string>("NullText");
		public static readonly DependencyProperty AcceptsReturnProperty = DP.Reg<TextEditBase, bool>("AcceptsReturn");
		public static readonly DependencyProperty AcceptsTabProperty = DP.Reg<TextEditBase, bool>("AcceptsTab");
		public static readonly DependencyProperty TextWrappingProperty = DP.Reg<TextEditBase, TextWrapping>("TextWrapping", TextWrapping.NoWrap);
		public static readonly DependencyProperty MaxLengthProperty = DP.Reg<TextEditBase, int>("MaxLength");
		public static readonly DependencyProperty CharacterCasingProperty = DP.Reg<TextEditBase, CharacterCasing>("CharacterCasing");
		public static readonly DependencyProperty HorizontalScrollBarVisibilityProperty = DP.Reg<TextEditBase, ScrollBarVisibility>("HorizontalScrollBarVisibility", ScrollBarVisibility.Hidden);
		public static readonly DependencyProperty VerticalScrollBarVisibilityProperty = DP.Reg<TextEditBase, ScrollBarVisibility>("VerticalScrollBarVisibility", ScrollBarVisibility.Hidden);
		public static readonly DependencyProperty SelectionOnFocusProperty = DP.Reg<TextEditBase, SelectionOnFocus>("SelectionOnFocus");

		public event TextChangedEventHandler TextChanged;

		public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value); }
		public string NullText { get => (string)GetValue(NullTextProperty); set => SetValue(NullTextProperty, value); }
		public bool AcceptsReturn { get => (bool)GetValue(AcceptsReturnProperty); set => SetValue(AcceptsReturnProperty, value); }
		public bool AcceptsTab { get => (bool)GetValue(AcceptsTabProperty); set => SetValue(AcceptsTabProperty, value); }
		public TextWrapping TextWrapping { get => (TextWrapping)GetValue(TextWrappingProperty); set => SetValue(TextWrappingProperty, value); }
		public int MaxLength { get => (int)GetValue(MaxLengthProperty); set => SetValue(MaxLengthProperty, value); }
		public CharacterCasing CharacterCasing { get => (CharacterCasing)GetValue(CharacterCasingProperty); set => SetValue(CharacterCasingProperty, value); }
		public ScrollBarVisibility HorizontalScrollBarVisibility { get => (ScrollBarVisibility)GetValue(HorizontalScrollBarVisibilityProperty); set => SetValue(HorizontalScrollBarVisibilityProperty, value); }
		public ScrollBarVisibility VerticalScrollBarVisibility { get => (ScrollBarVisibility)GetValue(VerticalScrollBarVisibilityProperty); set => SetValue(VerticalScrollBarVisibilityProperty, value); }
		public SelectionOnFocus SelectionOnFocus { get => (SelectionOnFocus)GetValue(SelectionOnFocusProperty); set => SetValue(SelectionOnFocusProperty, value); }

		public int SelectionStart { get; set; }
		public int SelectionLength { get; set; }
		public int CaretIndex { get; set; }
		public void SelectAll() { SelectionStart = 0; SelectionLength = (Text ?? string.Empty).Length; }
		public void Select(int start, int length) { SelectionStart = start; SelectionLength = length; }

		bool syncing;
		protected override void OnEditValueChanged(object oldValue, object newValue) {
			if (!syncing) { syncing = true; Text = newValue == null ? string.Empty : Convert.ToString(newValue); syncing = false; }
			base.OnEditValueChanged(oldValue, newValue);
		}
		protected virtual void OnTextChanged(string text) {
			if (!syncing) { syncing = true; EditValue = text; syncing = false; }
			TextChanged?.Invoke(this, new TextChangedEventArgs(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, UndoAction.None));
		}
	}

	public partial class TextEdit : TextEditBase {
		public static readonly DependencyProperty MaskProperty = DP.Reg<TextEdit, string>("Mask");
		public static readonly DependencyProperty MaskTypeProperty = DP.Reg<TextEdit, MaskType>("MaskType");
		public static readonly DependencyProperty MaskUseAsDisplayFormatProperty = DP.Reg<TextEdit, bool>("MaskUseAsDisplayFormat");
		public static readonly DependencyProperty EditValueTypeProperty = DP.Reg<TextEdit, Type>("EditValueType");
		public static readonly DependencyProperty AllowVisibilityAnimationProperty = DP.Reg<TextEdit, bool>("AllowVisibilityAnimation");
		public static readonly DependencyProperty AllowDefaultButtonProperty = DP.Reg<TextEdit, bool>("AllowDefaultButton", true);

		public string Mask { get => (string)GetValue(MaskProperty); set => SetValue(MaskProperty, value); }
		public MaskType MaskType { get => (MaskType)GetValue(MaskTypeProperty); set => SetValue(MaskTypeProperty, value); }
		public bool MaskUseAsDisplayFormat { get => (bool)GetValue(MaskUseAsDisplayFormatProperty); set => SetValue(MaskUseAsDisplayFormatProperty, value); }
		public Type EditValueType { get => (Type)GetValue(EditValueTypeProperty); set => SetValue(EditValueTypeProperty, value); }
		public bool AllowVisibilityAnimation { get => (bool)GetValue(AllowVisibilityAnimationProperty); set => SetValue(AllowVisibilityAnimationProperty, value); }
		public bool AllowDefaultButton { get => (bool)GetValue(AllowDefaultButtonProperty); set => SetValue(AllowDefaultButtonProperty, value); }
	}

	public class PasswordBoxEdit : TextEditBase {
		public string Password { get => Text; set => Text = value; }
	}
}
