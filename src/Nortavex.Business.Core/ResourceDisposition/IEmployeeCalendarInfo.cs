/*
 * Employee calendar view: work times and named holidays between two dates, named non-work times,
 * and an id.
 */
using System.Collections.Generic;

namespace Nortavex.Business.ResourceDisposition
{
    public interface IEmployeeCalendarInfo
    {
        IList<DateTimeInterval> GetWorkTimes(System.DateTime start, System.DateTime end);

        IList<NamedDateTimeInterval> GetHolidays(System.DateTime start, System.DateTime end);

        IEnumerable<NamedDateTimeInterval> NonWorkTimes { get; }

        long Id { get; }
    }
}
