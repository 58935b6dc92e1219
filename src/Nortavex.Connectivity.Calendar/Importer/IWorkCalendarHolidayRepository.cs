using System;

namespace Nortavex.Connectivity.Calendar.Importer
{
    /// <summary>
    /// Work calendar holiday respository
    /// </summary>
    public interface IWorkCalendarHolidayRepository
    {
        /// <summary>
        /// Get holiday Id using given work calendar Id and holiday date.
        /// </summary>
        /// <param name="workCalendarId">Work calendar Id</param>
        /// <param name="date">Holiday date</param>
        long GetHolidayId(long workCalendarId, DateTime date);
    }
}
