// Stand-in for DevExpress (DevExpress.Xpf.Scheduler): what the task calendar (024) calls on the scheduler: its views
// and visible dates, the selected appointments, the limit interval, its services (date navigation), the appointment
// storage with its data source and labels, and the event raised before the appointment form shows.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Media;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Services;
using DevExpress.Utils.Commands;

namespace DevExpress.Xpf.Scheduler {
	public delegate void EditAppointmentFormEventHandler(object sender, EditAppointmentFormEventArgs e);

	public class EditAppointmentFormEventArgs : EventArgs {
		public EditAppointmentFormEventArgs(Appointment appointment, CommandSourceType commandSourceType) { Appointment = appointment; CommandSourceType = commandSourceType; }
		public Appointment Appointment { get; }
		/// <summary>Whether the mouse (a double click) or a menu asked for the form.</summary>
		public CommandSourceType CommandSourceType { get; }
		public bool Cancel { get; set; }
	}

	public partial class SchedulerControl {
		readonly Dictionary<Type, object> services = new Dictionary<Type, object>();
		readonly Dictionary<SchedulerViewType, SchedulerViewBase> views = new Dictionary<SchedulerViewType, SchedulerViewBase>();
		DateTime start = DateTime.Today;

		public SchedulerControl() {
			foreach (SchedulerViewType type in Enum.GetValues(typeof(SchedulerViewType)))
				views[type] = type == SchedulerViewType.Timeline ? new TimelineView(this, type) : new SchedulerViewBase(this, type);
			services[typeof(IDateTimeNavigationService)] = new DateTimeNavigationService(this);
		}

		public event EditAppointmentFormEventHandler EditAppointmentFormShowing;

		public AppointmentBaseCollection SelectedAppointments { get; } = new AppointmentBaseCollection();
		public SchedulerViewType ActiveViewType { get; set; } = SchedulerViewType.Day;
		public SchedulerViewBase ActiveView => views[ActiveViewType];
		public TimelineView TimelineView => (TimelineView)views[SchedulerViewType.Timeline];
		/// <summary>The dates the scheduler may show; Nothing for no limit.</summary>
		public TimeInterval LimitInterval { get; set; }
		public SchedulerOptionsCustomization OptionsCustomization { get; } = new SchedulerOptionsCustomization();

		/// <summary>The first date the views show; moving it drops intervals set on the views.</summary>
		public DateTime Start {
			get => start;
			set { start = value; foreach (SchedulerViewBase view in views.Values) view.ClearVisibleIntervals(); }
		}

		public object GetService(Type serviceType) { services.TryGetValue(serviceType, out object service); return service; }
		public void AddService(Type serviceType, object service) { services[serviceType] = service; }
		public void RemoveService(Type serviceType) { services.Remove(serviceType); }

		/// <summary>Raises EditAppointmentFormShowing for an appointment; True when no handler cancelled the form.</summary>
		public bool ShowEditAppointmentForm(Appointment appointment, CommandSourceType commandSourceType) {
			var args = new EditAppointmentFormEventArgs(appointment, commandSourceType);
			EditAppointmentFormShowing?.Invoke(this, args);
			return !args.Cancel;
		}
	}

	/// <summary>A view of the scheduler: the dates it shows, from the scheduler's Start unless set.</summary>
	public class SchedulerViewBase {
		readonly SchedulerControl control;
		TimeIntervalCollection visibleIntervals;

		internal SchedulerViewBase(SchedulerControl control, SchedulerViewType type) {
			this.control = control;
			Type = type;
			SelectedInterval = new TimeInterval(control.Start, TimeSpan.FromDays(1));
		}

		public SchedulerViewType Type { get; }
		public string DisplayName => Type == SchedulerViewType.Timeline || Type == SchedulerViewType.Gantt ? Type.ToString() :
			(Type == SchedulerViewType.WorkWeek ? "Work Week" : Type == SchedulerViewType.FullWeek ? "Full Week" : Type.ToString()) + " Calendar";
		public TimeInterval SelectedInterval { get; set; }

		/// <summary>The dates shown: those set last, else a day, a week or a month from the scheduler's Start.</summary>
		public TimeIntervalCollection GetVisibleIntervals() {
			if (visibleIntervals != null) return visibleIntervals;
			DateTime first = control.Start.Date;
			TimeSpan span;
			switch (Type) {
				case SchedulerViewType.Day: span = TimeSpan.FromDays(1); break;
				case SchedulerViewType.WorkWeek: span = TimeSpan.FromDays(5); break;
				case SchedulerViewType.Week: case SchedulerViewType.FullWeek: span = TimeSpan.FromDays(7); break;
				default: span = first.AddMonths(1) - first; break;
			}
			return new TimeIntervalCollection { new TimeInterval(first, span) };
		}

		public void SetVisibleIntervals(TimeIntervalCollection intervals) { visibleIntervals = intervals; }
		internal void ClearVisibleIntervals() { visibleIntervals = null; }
	}

	public class TimelineView : SchedulerViewBase {
		internal TimelineView(SchedulerControl control, SchedulerViewType type) : base(control, type) { }
		/// <summary>Shows the interval given.</summary>
		public void GotoTimeInterval(TimeInterval interval) { SetVisibleIntervals(new TimeIntervalCollection { interval }); }
	}

	public class SchedulerOptionsCustomization {
		public UsedAppointmentType AllowAppointmentDrag { get; set; } = UsedAppointmentType.All;
	}

	/// <summary>The scheduler's own date navigation: moves its Start by the span of the active view.</summary>
	class DateTimeNavigationService : IDateTimeNavigationService {
		readonly SchedulerControl control;
		public DateTimeNavigationService(SchedulerControl control) { this.control = control; }
		public void GoToToday() { control.Start = DateTime.Today; }
		public void GoToDate(DateTime date) { control.Start = date; }
		public void GoToDate(DateTime date, SchedulerViewType viewType) { control.ActiveViewType = viewType; control.Start = date; }
		public void NavigateForward() { Move(1); }
		public void NavigateBackward() { Move(-1); }
		void Move(int direction) {
			TimeIntervalCollection visible = control.ActiveView.GetVisibleIntervals();
			TimeSpan span = visible.End - visible.Start;
			control.Start = control.Start + TimeSpan.FromTicks(span.Ticks * direction);
		}
	}

	public partial class SchedulerStorage {
		public AppointmentStorage AppointmentStorage { get; } = new AppointmentStorage();
	}

	public class AppointmentStorage {
		/// <summary>The objects the appointments are read from.</summary>
		public object DataSource { get; set; }
		public ObservableCollection<AppointmentLabel> Labels { get; } = new ObservableCollection<AppointmentLabel>();
	}

	public class AppointmentLabel {
		public AppointmentLabel(Color color, string displayName) { Color = color; DisplayName = displayName; }
		public Color Color { get; set; }
		public string DisplayName { get; set; }
	}
}
