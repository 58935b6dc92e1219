using iCal;

namespace Nortavex.Connectivity.Calendar.Exporter
{
    /// <summary>
    /// Strategy for exporting generic portal calendar items.
    /// </summary>
    public interface IStrategy
    {
        /// <summary>
        /// Export a generic calendar item to iCal.
        /// </summary>
        /// <param name="iCal">iCal instance</param>
        /// <param name="calendarItem">Calendar item to export</param>
        void Do(iCalendar iCal, PortalCalendarItem calendarItem);
    }
}
