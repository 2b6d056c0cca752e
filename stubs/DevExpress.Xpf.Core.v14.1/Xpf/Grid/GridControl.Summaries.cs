// Stand-in for DevExpress (DevExpress.Xpf.Grid): the summary refresh that 024's time ledger asks for when its
// current row changes. The stand-in calculates no summaries, so there is nothing to refresh.
namespace DevExpress.Xpf.Grid {
	public partial class GridControl {
		public void UpdateTotalSummary() { }
		public void UpdateGroupSummary() { }
	}
}
