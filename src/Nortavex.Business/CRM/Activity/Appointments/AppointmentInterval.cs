/*
 * Builds the default appointment slot: half an hour starting at the next full hour after the time
 * service's current time.
 */
using System.Web.Caching;
using Nortavex;

namespace Nortavex.Business.CRM.Activity.Appointments {
	#nullable enable
    public class AppointmentInterval {
        public static DateTimeInterval GetDefaultInterval(ITimeService timeService) {
            var today = timeService.Now;
            // E.g. 14:20 gives 15:00–15:30; at 23:xx, AddHours rolls over to 00:00 next day.
            var from = today.Date.AddHours(today.Hour + 1);
            var duration = 0.5;
            return new DateTimeInterval(from, from.AddHours(duration));
        }
    }
}
