// Stand-in for DevExpress (DevExpress.XtraScheduler): the scheduler's view types and which appointments an action applies to.
namespace DevExpress.XtraScheduler {
	public enum SchedulerViewType { Day, Week, Month, WorkWeek, Timeline, Gantt, FullWeek }
	public enum UsedAppointmentType { None, All, Custom, Recurring, NonRecurring }
}
