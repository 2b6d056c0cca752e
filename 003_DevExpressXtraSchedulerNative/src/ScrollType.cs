/*
 * Three-way scroll target where Resources is the zero value, so default(ScrollType) is Resources,
 * not None.
 */
namespace DevExpress.XtraScheduler.Native {
	public enum ScrollType {
		Resources,
		DateTime,
		None
	}
}
