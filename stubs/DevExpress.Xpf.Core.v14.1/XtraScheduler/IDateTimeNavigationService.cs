// Stand-in for DevExpress (DevExpress.XtraScheduler.Services): the service that moves a scheduler's visible dates.
using System;

namespace DevExpress.XtraScheduler.Services {
	public interface IDateTimeNavigationService {
		void GoToToday();
		void GoToDate(DateTime date);
		void GoToDate(DateTime date, SchedulerViewType viewType);
		void NavigateForward();
		void NavigateBackward();
	}
}
