using System;

namespace Nortavex.Business.CustomerServices.Scheduling
{
    /// <summary>
    /// Passed to the error handler when creating a single occurrence's service order fails.
    /// </summary>
    public class ScheduleOccurrenceErrorEventArgs : EventArgs
    {
        /// <summary>
        /// Only the ids are filled in here. The names are left unset.
        /// </summary>
        public MaintenanceObjectServiceData Data { get; set; }
        /// <summary>
        /// Occurrence date
        /// </summary>
        public DateTime Date { get; set; }
        /// <summary>
        /// Exception that occurred on scheduling
        /// </summary>

        public Exception Exception { get; set; }
    }
}
