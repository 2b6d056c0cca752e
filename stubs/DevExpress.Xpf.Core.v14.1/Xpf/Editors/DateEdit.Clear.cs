// Stand-in for DevExpress (DevExpress.Xpf.Editors): emptying a date editor (024's date range control).
namespace DevExpress.Xpf.Editors {
	public partial class DateEdit {
		public void Clear() { EditValue = null; }
	}
}
