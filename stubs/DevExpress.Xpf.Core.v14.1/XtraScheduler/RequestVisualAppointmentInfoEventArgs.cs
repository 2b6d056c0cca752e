// Stand-in for DevExpress (XtraScheduler): the event data of RequestVisualAppointmentInfoEventHandler.
using System;

namespace DevExpress.XtraScheduler.Native {
	public class RequestVisualAppointmentInfoEventArgs : EventArgs {
	}
}
