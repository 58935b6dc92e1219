/*
 * Command removing a series by id, optionally naming one appointment as excluded; the one-argument
 * constructor uses ItemUniqueId.Empty for that.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class DeleteRecurrenceCommand : IAppointmentCommand
    {
        public ItemUniqueId RecurrenceId { get; }
        public ItemUniqueId ExcludeAppointmentId { get; }

        public DeleteRecurrenceCommand(ItemUniqueId recurrenceId)
            : this(recurrenceId, ItemUniqueId.Empty)
        {
        }

        public DeleteRecurrenceCommand(ItemUniqueId recurrenceId, ItemUniqueId excludeAppointmentId)
        {
            RecurrenceId = recurrenceId;
            ExcludeAppointmentId = excludeAppointmentId;
        }

        public override bool Equals(object obj)
        {
            if (!(obj is DeleteRecurrenceCommand other))
            {
                return false;
            }
            if (RecurrenceId != other.RecurrenceId)
            {
                return false;
            }
            // Exclude ids that differ under != still count as equal when both report IsEmpty.
            if (ExcludeAppointmentId != other.ExcludeAppointmentId && !(ExcludeAppointmentId.IsEmpty && other.ExcludeAppointmentId.IsEmpty))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Combines the series id and exclude id hashes by XOR.
        /// </summary>
        public override int GetHashCode()
        {
            return RecurrenceId.GetHashCode() ^ ExcludeAppointmentId.GetHashCode();
        }
    }
}
