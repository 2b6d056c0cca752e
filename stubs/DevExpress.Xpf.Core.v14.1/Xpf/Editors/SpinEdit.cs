// Stand-in for DevExpress (DevExpress.Xpf.Editors): the numeric spin editor; Value mirrors the edit value.
using System;
using System.Windows;

namespace DevExpress.Xpf.Editors {
	public class SpinEdit : ButtonEdit {
		public static readonly DependencyProperty ValueProperty = DP.TwoWay<SpinEdit, decimal>("Value", 0m,
			(d, e) => { var edit = (SpinEdit)d; if (!Equals(edit.EditValue, e.NewValue)) edit.EditValue = e.NewValue; });
		public static readonly DependencyProperty MinValueProperty = DP.Reg<SpinEdit, decimal?>("MinValue");
		public static readonly DependencyProperty MaxValueProperty = DP.Reg<SpinEdit, decimal?>("MaxValue");
		public static readonly DependencyProperty IncrementProperty = DP.Reg<SpinEdit, decimal>("Increment", 1m);
		public static readonly DependencyProperty IsFloatValueProperty = DP.Reg<SpinEdit, bool>("IsFloatValue", true);
		public static readonly DependencyProperty Allow3StateValueProperty = DP.Reg<SpinEdit, bool>("Allow3StateValue");

		public decimal Value { get => (decimal)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
		public decimal? MinValue { get => (decimal?)GetValue(MinValueProperty); set => SetValue(MinValueProperty, value); }
		public decimal? MaxValue { get => (decimal?)GetValue(MaxValueProperty); set => SetValue(MaxValueProperty, value); }
		public decimal Increment { get => (decimal)GetValue(IncrementProperty); set => SetValue(IncrementProperty, value); }
		public bool IsFloatValue { get => (bool)GetValue(IsFloatValueProperty); set => SetValue(IsFloatValueProperty, value); }
		public bool Allow3StateValue { get => (bool)GetValue(Allow3StateValueProperty); set => SetValue(Allow3StateValueProperty, value); }

		protected override void OnEditValueChanged(object oldValue, object newValue) {
			if (newValue != null && decimal.TryParse(Convert.ToString(newValue), out decimal number)) Value = number;
			base.OnEditValueChanged(oldValue, newValue);
		}
	}
}
