// Stand-in for DevExpress (DevExpress.Xpf.Grid): the column's chooser caption and auto-filter option that DorreRa's set-up windows use.
namespace DevExpress.Xpf.Grid {
	public partial class ColumnBase {
		public bool ImmediateUpdateAutoFilter { get; set; }
		/// <summary>The caption the column chooser shows: the column's header.</summary>
		public object ActualColumnChooserHeaderCaption => Header;
	}
}
