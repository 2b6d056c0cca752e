// Stand-in for DevExpress (DevExpress.Xpf.Editors): the check box editor; IsChecked mirrors the edit value
// and raises Checked and Unchecked as a WPF check box does.
using System.Windows;
using System.Windows.Markup;

namespace DevExpress.Xpf.Editors {
	[ContentProperty("Content")]
	public class CheckEdit : BaseEdit {
		public static readonly DependencyProperty IsCheckedProperty = DP.TwoWay<CheckEdit, bool?>("IsChecked", false,
			(d, e) => ((CheckEdit)d).OnIsCheckedChanged((bool?)e.NewValue));
		public static readonly DependencyProperty ContentProperty = DP.Reg<CheckEdit, object>("Content");
		public static readonly DependencyProperty IsThreeStateProperty = DP.Reg<CheckEdit, bool>("IsThreeState");

		public event RoutedEventHandler Checked;
		public event RoutedEventHandler Unchecked;
		public event RoutedEventHandler Indeterminate;
		public event RoutedEventHandler Click;

		public bool? IsChecked { get => (bool?)GetValue(IsCheckedProperty); set => SetValue(IsCheckedProperty, value); }
		public object Content { get => GetValue(ContentProperty); set => SetValue(ContentProperty, value); }
		public bool IsThreeState { get => (bool)GetValue(IsThreeStateProperty); set => SetValue(IsThreeStateProperty, value); }

		void OnIsCheckedChanged(bool? value) {
			if (!Equals(EditValue, value)) EditValue = value;
			var handler = value == true ? Checked : value == false ? Unchecked : Indeterminate;
			handler?.Invoke(this, new RoutedEventArgs());
		}
		protected override void OnEditValueChanged(object oldValue, object newValue) {
			bool? value = newValue is bool b ? b : (bool?)null;
			if (IsChecked != value) IsChecked = value;
			base.OnEditValueChanged(oldValue, newValue);
		}
	}
}
