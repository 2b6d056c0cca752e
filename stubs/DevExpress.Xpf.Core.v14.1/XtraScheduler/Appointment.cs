// Stand-in for DevExpress (DevExpress.XtraScheduler): an appointment, a list of them, and a list of time intervals
// with the span they cover.
using System;
using System.Collections.ObjectModel;

namespace DevExpress.XtraScheduler {
	public class Appointment {
		public object Id { get; set; }
		public string Subject { get; set; }
		public string Description { get; set; }
		public string Location { get; set; }
		public object StatusId { get; set; }
		public object LabelId { get; set; }
		public DateTime Start { get; set; }
		public DateTime End { get; set; }
		public bool AllDay { get; set; }
	}

	public class AppointmentBaseCollection : Collection<Appointment> {
	}

	public class TimeIntervalCollection : Collection<TimeInterval> {
		/// <summary>The earliest start of the intervals (DateTime.MinValue when there are none).</summary>
		public DateTime Start {
			get { DateTime start = DateTime.MaxValue; foreach (TimeInterval i in this) if (i.Start < start) start = i.Start; return Count == 0 ? DateTime.MinValue : start; }
		}
		/// <summary>The latest end of the intervals (DateTime.MinValue when there are none).</summary>
		public DateTime End {
			get { DateTime end = DateTime.MinValue; foreach (TimeInterval i in this) if (i.End > end) end = i.End; return end; }
		}
	}
}
