/*
 * Stores a CalendarControl.Item on a scheduler appointment under the custom field "SourceItem" and
 * reads it back, so the item travels with the appointment.
 */
using DevExpress.XtraScheduler;
using Nortavex.Controls.Calendar;
using System;

namespace Nortavex.Controls.Extensions
{
    public static class AppointmentExtensions
    {
        public static CalendarControl.Item GetSourceItem(this Appointment appointment)
        {
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            // A value of any other type in this field makes the cast throw InvalidCastException.
            return (CalendarControl.Item)appointment.CustomFields["SourceItem"];
        }

        public static void SetSourceItem(this Appointment appointment, CalendarControl.Item item)
        {
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            if (item == null)
            {
                throw new ArgumentNullException(nameof(item));
            }

            // Replaces any item stored before.
            appointment.CustomFields["SourceItem"] = item;
        }
    }
}
