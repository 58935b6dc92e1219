/*
 * Turns an employee calendar into time periods for resource planning. Work times and holidays for
 * a start–end range, plus the calendar's non-work times, each become a period with its start and a
 * duration of End minus Start. The calendar given to the constructor is the only state, and a null
 * calendar makes both methods return empty collections.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business;
using Nortavex.Business.ResourceDisposition;
using Nortavex.Controls.ResourceDisposition;
using Nortavex.Utils;

namespace Nortavex.Business.CustomerServices.ServiceOrders
{
    class ResourceTimePeriodProvider : IResourceWorkTimePeriodProvider, IResourceTimePeriodProvider
    {
        private readonly IEmployeeCalendarInfo employeeCalendar;

        public ResourceTimePeriodProvider(IEmployeeCalendarInfo employeeCalendar)
        {
            this.employeeCalendar = employeeCalendar;
        }

        /// <summary>
        /// A reason key is added only when its source has entries, so callers get no key rather
        /// than an empty list. Absences ignore the range: they come from NonWorkTimes as
        /// TimeAbsencePeriodInfo and keep Id, with Name copied into Subject.
        /// </summary>
        public IDictionary<TimeReasonType, ICollection<TimePeriodInfo>> GetTimeReasons(DateTime start, DateTime end)
        {
            var result = new Dictionary<TimeReasonType, ICollection<TimePeriodInfo>>();
            if(employeeCalendar == null)
                return result;

            var workTimePeriods = employeeCalendar.GetWorkTimes(start, end);
            if (!workTimePeriods.IsEmpty())
            {
                result.Add(TimeReasonType.Work, workTimePeriods.Select(i => new TimePeriodInfo { Start = i.Start, Duration = i.End - i.Start }).ToList());
            }

            var holidays = employeeCalendar.GetHolidays(start, end);
            if (!holidays.IsEmpty())
            {
                result.Add(TimeReasonType.Holiday, holidays.Select(i => new TimePeriodInfo { Start = i.Start, Duration = i.End - i.Start }).ToList());
            }

            var absenceTimes = employeeCalendar.NonWorkTimes;
            if (!absenceTimes.IsEmpty())
            {
                result.Add(TimeReasonType.Absence, absenceTimes.Select(i => new TimeAbsencePeriodInfo { Id = i.Id, Subject = i.Name, Start = i.Start, Duration = i.End - i.Start }).ToList<TimePeriodInfo>());
            }
            return result;
        }

        /// <summary>
        /// Uses the same mapping as the Work entry above but returns a flat list. For example, a
        /// work time from 08:00 to 12:00 becomes Start 08:00 with a Duration of 4 hours.
        /// </summary>
        public ICollection<TimePeriodInfo> GetWorkTimes(DateTime start, DateTime end)
        {
            var result = new List<TimePeriodInfo>();
            if (employeeCalendar == null)
                return result;

            var workTimePeriods = employeeCalendar.GetWorkTimes(start, end);
            if (!workTimePeriods.IsEmpty())
            {
                result.AddRange(workTimePeriods.Select(i => new TimePeriodInfo{Start = i.Start, Duration = i.End - i.Start}));
            }

            return result;
        }
    }
}
