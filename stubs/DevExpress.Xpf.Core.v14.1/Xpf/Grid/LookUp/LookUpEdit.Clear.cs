// Stand-in for DevExpress (DevExpress.Xpf.Grid.LookUp): emptying a lookup, which 024's know-your-client form does to
// load a form again.
namespace DevExpress.Xpf.Grid.LookUp {
	public partial class LookUpEdit {
		public void Clear() { EditValue = null; }
	}
}
