/*
 * Event argument types for the calendar: one carries a date range to load together with the
 * visible area and a set of ids, and the other wraps a single item and reports whether it is
 * missing.
 */
using System;
using static Nortavex.Controls.Calendar.CalendarControl;

namespace Nortavex.Controls.Calendar
{
    public class LoadAppointmentsEventAgrs : EventArgs
    {
        /// <summary>
        /// This constructor leaves VisibleAreaStartDate and VisibleAreaEndDate at default(DateTime)
        /// and Ids at null.
        /// </summary>
        [Obsolete]
        public LoadAppointmentsEventAgrs(DateTime startDate, DateTime endDate)
        {
            StartDate = startDate;
            EndDate = endDate;
        }

        public LoadAppointmentsEventAgrs(DateTime startDate, DateTime endDate, DateTime visibleAreaStartDate, DateTime visibleAreaEndDate, long[] ids)
        {
            StartDate = startDate;
            EndDate = endDate;
            VisibleAreaStartDate = visibleAreaStartDate;
            VisibleAreaEndDate = visibleAreaEndDate;
            Ids = ids;
        }

        public DateTime StartDate { get; private set; }
        public DateTime EndDate { get; private set; }

        public DateTime VisibleAreaStartDate { get; private set; }
        public DateTime VisibleAreaEndDate { get; private set; }

        public long[] Ids { get; private set; }
    }

    public class AppointmentEventAgrs : EventArgs
    {
        private readonly Item _item;

        public AppointmentEventAgrs(Item item)
        {
            _item = item;
        }

        public Item Item
        {
            get { return _item; }
        }

        public bool IsEmpty
        {
            // True when the event was raised without an item.
            get { return Item == null; }
        }
    }
}
