// Stand-in for DevExpress (DevExpress.Xpf.Scheduler): the scheduler control, its menu and editor events, and the storage whose events ask for appointments.
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Bars;
using DevExpress.XtraScheduler;

namespace DevExpress.Xpf.Scheduler {
	public delegate void InplaceEditorEventHandler(object sender, InplaceEditorEventArgs e);
	public delegate void SchedulerMenuEventHandler(object sender, SchedulerMenuEventArgs e);

	public class InplaceEditorEventArgs : RoutedEventArgs {
		public bool Cancel { get; set; }
	}

	/// <summary>The event data of a scheduler menu about to show.</summary>
	public class SchedulerMenuEventArgs : RoutedEventArgs {
		public SchedulerMenuEventArgs(PopupMenu menu) { Menu = menu; }
		public PopupMenu Menu { get; }
	}

	public partial class SchedulerControl : Control {
		public event InplaceEditorEventHandler InplaceEditorShowing;
		public event SchedulerMenuEventHandler PopupMenuShowing;
		public event System.EventHandler SelectionChanged;

		public static readonly DependencyProperty StorageProperty = DP.Reg<SchedulerControl, SchedulerStorage>("Storage");
		public SchedulerStorage Storage { get => (SchedulerStorage)GetValue(StorageProperty); set => SetValue(StorageProperty, value); }
	}

	public partial class SchedulerStorage : FrameworkContentElement {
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
