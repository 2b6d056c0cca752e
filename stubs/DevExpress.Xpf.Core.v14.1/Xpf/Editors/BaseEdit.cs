// Stand-in for DevExpress (DevExpress.Xpf.Editors): the base of the editors; holds the edit value and reports its changes.
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Editors.Validation;

namespace DevExpress.Xpf.Editors {
	public partial class BaseEdit : Control {
		public static readonly DependencyProperty EditValueProperty = DP.TwoWay<BaseEdit, object>("EditValue", null,
			(d, e) => ((BaseEdit)d).OnEditValueChanged(e.OldValue, e.NewValue));
		public static readonly DependencyProperty IsReadOnlyProperty = DP.Reg<BaseEdit, bool>("IsReadOnly");
		public static readonly DependencyProperty ShowBorderProperty = DP.Reg<BaseEdit, bool>("ShowBorder", true);
		public static readonly DependencyProperty DisplayFormatStringProperty = DP.Reg<BaseEdit, string>("DisplayFormatString");
		public static readonly DependencyProperty AllowNullInputProperty = DP.Reg<BaseEdit, bool>("AllowNullInput");
		public static readonly DependencyProperty StyleSettingsProperty = DP.Reg<BaseEdit, BaseEditStyleSettings>("StyleSettings");

		public event EditValueChangedEventHandler EditValueChanged;
		public event ValidationEventHandler Validate;

		public object EditValue { get => GetValue(EditValueProperty); set => SetValue(EditValueProperty, value); }
		public bool IsReadOnly { get => (bool)GetValue(IsReadOnlyProperty); set => SetValue(IsReadOnlyProperty, value); }
		public bool ShowBorder { get => (bool)GetValue(ShowBorderProperty); set => SetValue(ShowBorderProperty, value); }
		public string DisplayFormatString { get => (string)GetValue(DisplayFormatStringProperty); set => SetValue(DisplayFormatStringProperty, value); }
		public bool AllowNullInput { get => (bool)GetValue(AllowNullInputProperty); set => SetValue(AllowNullInputProperty, value); }
		public BaseEditStyleSettings StyleSettings { get => (BaseEditStyleSettings)GetValue(StyleSettingsProperty); set => SetValue(StyleSettingsProperty, value); }
		public string DisplayText => EditValue == null ? string.Empty : EditValue.ToString();

		/// <summary>Asks the handlers of Validate whether the edit value is valid.</summary>
		public bool DoValidate() {
			var args = new ValidationEventArgs(EditValue);
			Validate?.Invoke(this, args);
			return args.IsValid;
		}

		protected virtual void OnEditValueChanged(object oldValue, object newValue) {
			EditValueChanged?.Invoke(this, new EditValueChangedEventArgs(oldValue, newValue));
		}
	}
}
