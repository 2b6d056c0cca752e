// Stand-in for DevExpress (DevExpress.Xpf.Scheduler): the scheduler control and the storage whose events ask for appointments.
using System.Windows;
using System.Windows.Controls;
using DevExpress.XtraScheduler;

namespace DevExpress.Xpf.Scheduler {
	public class SchedulerControl : Control {
		public static readonly DependencyProperty StorageProperty = DP.Reg<SchedulerControl, SchedulerStorage>("Storage");
		public SchedulerStorage Storage { get => (SchedulerStorage)GetValue(StorageProperty); set => SetValue(StorageProperty, value); }
	}

	public class SchedulerStorage : FrameworkContentElement {
		public event FetchAppointmentsEventHandler FetchAppointments;
		public event PersistentObjectCancelEventHandler FilterAppointment;

		/// <summary>Asks the handlers of FetchAppointments to load the appointments of an interval.</summary>
		public void RefreshData(TimeInterval interval) { FetchAppointments?.Invoke(this, new FetchAppointmentsEventArgs(interval)); }
		/// <summary>Asks the handlers of FilterAppointment whether an object is hidden.</summary>
		public bool IsFiltered(PersistentObject obj) {
			var args = new PersistentObjectCancelEventArgs(obj);
			FilterAppointment?.Invoke(this, args);
			return args.Cancel;
		}
	}
}
