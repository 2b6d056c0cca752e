/*
 * Two-state setting where Always is the zero value, so an unassigned field defaults to Always.
 */
namespace DevExpress.XtraScheduler.Native {
	public enum ScrollBarVisibility {
		Always, 
		Never
	}
}
