using System;
using DevExpress.XtraScheduler;

namespace Nortavex.Controls.Gantt.Helpers
{
    /// <summary>
    ///     Extentions for <see cref="Appointment" /> appointments.
    /// </summary>
    internal static class GanttAppointmentExtentions
    {
        /// <summary>
        ///     Gets the identifier of business object.
        /// </summary>
        /// <param name="appointment">Appointment.</param>
        public static Int64? GetBusinessObjectId(this Appointment appointment)
        {
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            // The cast requires "BusinessObjectId" to hold a boxed Int64 or null; any other boxed
            // type throws InvalidCastException.
            return (Int64?) appointment.CustomFields["BusinessObjectId"];
        }

        /// <summary>
        ///     Gets the type of item.
        /// </summary>
        /// <param name="appointment">Appointment.</param>
        public static GanttItemType GetItemType(this Appointment appointment)
        {
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            // The unboxing cast throws when "ItemType" is missing or null, or when it is boxed as
            // a type other than GanttItemType or its underlying integer type.
            return (GanttItemType) appointment.CustomFields["ItemType"];
        }

        /// <summary>
        ///     Gets the flag of allowing to move.
        /// </summary>
        /// <param name="appointment">Appointment.</param>
        public static Boolean GetAllowDrag(this Appointment appointment)
        {
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            // A missing or null "AllowDrag" field makes this unboxing cast throw rather than
            // default to false.
            return (Boolean) appointment.CustomFields["AllowDrag"];
        }

        /// <summary>
        ///     Gets the flag of allowing to resize.
        /// </summary>
        /// <param name="appointment">Appointment.</param>
        public static Boolean GetAllowResize(this Appointment appointment)
        {
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            // As with AllowDrag, "AllowResize" must be set to a Boolean before this method is
            // called.
            return (Boolean) appointment.CustomFields["AllowResize"];
        }
    }
}
