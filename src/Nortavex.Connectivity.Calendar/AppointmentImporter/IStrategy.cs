using OblaTec.BW2Browser.Database;
using System.Collections.Generic;
using iCal;

namespace Nortavex.Connectivity.Calendar.AppointmentImporter
{
    /// <summary>
    /// Interface for importing events
    /// </summary>
    public interface IStrategy
    {
        /// <summary>
        /// Import events from a file to the local database
        /// </summary>
        /// <param name="dbs">DBScript</param>
        /// <param name="calendarEvents">Calendar events</param>
        /// <param name="importSettings">Import Settings</param>
        /// <returns>Count of imported items</returns>
        int Do(DBScript dbs, IEnumerable<IEvent> calendarEvents, ImportSettings importSettings);
    }
}
