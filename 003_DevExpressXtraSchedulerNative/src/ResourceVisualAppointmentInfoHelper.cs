/*
 * Declares the handler signature that receives a sender and a
 * RequestVisualAppointmentInfoEventArgs for visual appointment info requests.
 */
namespace DevExpress.XtraScheduler.Native {
	public delegate void RequestVisualAppointmentInfoEventHandler(object sender, RequestVisualAppointmentInfoEventArgs e);
}
