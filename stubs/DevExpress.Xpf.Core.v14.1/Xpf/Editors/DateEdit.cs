// Stand-in for DevExpress (DevExpress.Xpf.Editors): the date editor; DateTime mirrors the edit value.
using System;
using System.Windows;

namespace DevExpress.Xpf.Editors {
	public partial class DateEdit : PopupBaseEdit {
		public static readonly DependencyProperty DateTimeProperty = DP.TwoWay<DateEdit, DateTime>("DateTime", DateTime.MinValue,
			(d, e) => { var edit = (DateEdit)d; if (!Equals(edit.EditValue, e.NewValue)) edit.EditValue = e.NewValue; });
		public static readonly DependencyProperty MinValueProperty = DP.Reg<DateEdit, DateTime?>("MinValue");
		public static readonly DependencyProperty MaxValueProperty = DP.Reg<DateEdit, DateTime?>("MaxValue");

		public DateTime DateTime { get => (DateTime)GetValue(DateTimeProperty); set => SetValue(DateTimeProperty, value); }
		public DateTime? MinValue { get => (DateTime?)GetValue(MinValueProperty); set => SetValue(MinValueProperty, value); }
		public DateTime? MaxValue { get => (DateTime?)GetValue(MaxValueProperty); set => SetValue(MaxValueProperty, value); }

		protected override void OnEditValueChanged(object oldValue, object newValue) {
			if (newValue is DateTime date) DateTime = date;
			else if (newValue == null) DateTime = DateTime.MinValue;
			base.OnEditValueChanged(oldValue, newValue);
		}
	}
}
