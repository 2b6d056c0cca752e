// Stand-in for DevExpress (DevExpress.Xpf.Grid): the shared setting that lets grids measure without a size limit
// (024's My Overview sets it).
namespace DevExpress.Xpf.Grid {
	public abstract partial class DataControlBase {
		public static bool AllowInfiniteGridSize { get; set; }
	}
}
