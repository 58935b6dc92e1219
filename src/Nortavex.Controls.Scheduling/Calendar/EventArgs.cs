/*
 * Event argument types for the calendar: a general cancellable one, and one describing a proposed
 * move or resize of a calendar item, which handlers can refuse through Allow.
 */
using System;
using DevExpress.XtraScheduler;

namespace Nortavex.Controls.Calendar
{
    public class CancelEventAgrs : EventArgs
    {
        public bool Cancel { get; set; }
    }
    public class MoveOrResizeAppointmentEventAgrs : EventArgs
    {
        public MoveOrResizeAppointmentEventAgrs(CalendarControl.Item item, DateTime newStartDate, DateTime newEndDate, bool isAllDay)
        {
            this.Item = item;
            this.NewStartDate = newStartDate;
            this.NewEndDate = newEndDate;
            // A move or resize is allowed by default, so a handler must set Allow to false to
            // refuse it.
            this.Allow = true;
            this.IsAllDay = isAllDay;
        }
        
        public DateTime NewEndDate { get; private set; }

        public DateTime NewStartDate { get; private set; }

        public CalendarControl.Item Item { get; private set; }

        public bool IsAllDay { get; private set; }
        
        public bool IsEmpty { get { return Item == null; } }

        public bool Allow { get; set; }
    }
}
