// Stand-in for DevExpress (DevExpress.XtraScheduler): a time interval, a stored object, and the event data of fetching
// appointments for an interval and of filtering a stored object.
using System;

namespace DevExpress.XtraScheduler {
	public class TimeInterval {
		public TimeInterval() { }
		public TimeInterval(DateTime start, DateTime end) { Start = start; End = end; }
		public TimeInterval(DateTime start, TimeSpan duration) : this(start, start + duration) { }
		public DateTime Start { get; set; }
		public DateTime End { get; set; }
		public TimeSpan Duration => End - Start;
		public bool Contains(DateTime date) { return date >= Start && date < End; }
	}

	public class PersistentObject {
		public object Id { get; set; }
	}

	public delegate void FetchAppointmentsEventHandler(object sender, FetchAppointmentsEventArgs e);
	public delegate void PersistentObjectCancelEventHandler(object sender, PersistentObjectCancelEventArgs e);

	public class FetchAppointmentsEventArgs : EventArgs {
		public FetchAppointmentsEventArgs(TimeInterval interval) { Interval = interval; }
		public TimeInterval Interval { get; }
		public bool ForceReloadAppointments { get; set; }
	}

	public class PersistentObjectEventArgs : EventArgs {
		public PersistentObjectEventArgs(PersistentObject obj) { Object = obj; }
		public PersistentObject Object { get; }
	}

	public class PersistentObjectCancelEventArgs : PersistentObjectEventArgs {
		public PersistentObjectCancelEventArgs(PersistentObject obj) : base(obj) { }
		public bool Cancel { get; set; }
	}
}
