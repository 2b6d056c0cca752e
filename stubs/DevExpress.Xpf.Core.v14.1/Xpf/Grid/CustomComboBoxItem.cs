// Stand-in for DevExpress (DevExpress.Xpf.Grid): an item of a column's filter drop-down: the text shown and the
// filter criteria it applies (024's task grid).
namespace DevExpress.Xpf.Grid {
	public class CustomComboBoxItem {
		public object DisplayValue { get; set; }
		public object EditValue { get; set; }
		public override string ToString() { return DisplayValue?.ToString() ?? string.Empty; }
	}
}
