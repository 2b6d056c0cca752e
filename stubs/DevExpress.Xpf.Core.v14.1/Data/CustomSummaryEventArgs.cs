// Stand-in for DevExpress (DevExpress.Data): the event data of a custom summary.
using System;

namespace DevExpress.Data {
	public delegate void CustomSummaryEventHandler(object sender, CustomSummaryEventArgs e);

	public class CustomSummaryEventArgs : EventArgs {
		public CustomSummaryProcess SummaryProcess { get; set; }
		public object Item { get; set; }
		public object FieldValue { get; set; }
		public object TotalValue { get; set; }
		public bool TotalValueReady { get; set; }
		public int RowHandle { get; set; }
		public object Row { get; set; }
		public bool IsTotalSummary { get; set; }
		public bool IsGroupSummary { get; set; }
		public int GroupRowHandle { get; set; }
	}
}
