/*
 * Command that ends an existing series at EndDate. Two commands are equal only when both the
 * series id and the end date match, and the hash uses just the id, so equal commands hash alike.
 */
using System;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class CompleteRecurrenceCommand : IAppointmentCommand
    {
        public DateTime EndDate { get; }
        public ItemUniqueId RecurrenceId { get; }

        public CompleteRecurrenceCommand(DateTime endDate, ItemUniqueId recurrenceId)
        {
            EndDate = endDate;
            RecurrenceId = recurrenceId;
        }

        public override bool Equals(object obj)
        {
            if (!(obj is CompleteRecurrenceCommand other))
            {
                return false;
            }
            return RecurrenceId == other.RecurrenceId
                && EndDate == other.EndDate;
        }

        public override int GetHashCode()
        {
            return RecurrenceId.GetHashCode();
        }
    }
}
