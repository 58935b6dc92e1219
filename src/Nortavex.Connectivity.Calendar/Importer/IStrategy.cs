using OblaTec.BW2Browser.Database;
using iCal;

namespace Nortavex.Connectivity.Calendar.Importer
{
    /// <summary>
    /// Interface for generic calendar event importer
    /// </summary>
    public interface IStrategy
    {
        /// <summary>
        /// Import a generic calendar event
        /// </summary>
        /// <param name="dbs">Database script</param>
        /// <param name="calendarEvent">The calendar event.</param>
        /// <param name="workCalendarId">Work calendar Id.</param>
        ImportStatus Do(DBScript dbs, IEvent calendarEvent, long workCalendarId);
    }
}
