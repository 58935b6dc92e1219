/*
 * Argument types raised by the Gantt manager: a date range request for FetchData, and item
 * identity with a Cancel flag for item events.
 */
using System;
using DevExpress.XtraScheduler;

namespace Nortavex.Controls.Gantt
{
    public class FetchDataEventArgs : EventArgs
    {
        public FetchDataEventArgs(DateTime startDate, DateTime endDate)
        {
            StartDate = startDate;
            EndDate = endDate;
        }
        public DateTime EndDate { get; set; }

        public DateTime StartDate { get; set; }
    }

    public abstract class BaseItemEventArgs : EventArgs
    {
        public long? BusinessObjectId { get; set; }

        public long Id { get; set; }

        public GanttItemType ItemType { get; set; }
        /// <summary>
        /// GanttControl writes this back when the form cancels or throws.
        /// </summary>
        public bool Cancel { get; set; }
    }
}
