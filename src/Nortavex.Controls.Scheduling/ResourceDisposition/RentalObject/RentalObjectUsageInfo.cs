/*
 * Defines the usage entries shown on a rental object's timeline. A base type extends
 * AppointmentInfo with the object id, an end time and display strings. Subtypes for rental notes,
 * pauses and service orders add record ids or a note number, while StatusUsageInfo adds nothing.
 */
using System;

namespace Nortavex.Controls.ResourceDisposition.RentalObject
{
    public class RentalNoteUsageInfo : RentalObjectUsageInfo
    {
        public long RentStatusId { get; set; }

        public long AccountId { get; set; }

        public long ContactId { get; set; }
          
        public long ProjectId { get; set; }
    }

    public class RentalPauseUsageInfo : RentalObjectUsageInfo
    {
        public int RentalNoteNumber { get; set; }
    }

    public class ServiceOrderUsageInfo : RentalObjectUsageInfo
    {
        public long AccountId { get; set; }

        public long ContactId { get; set; }

        public long ProjectId { get; set; }
    }

    public class StatusUsageInfo : RentalObjectUsageInfo
    {
    }

    public class RentalObjectUsageInfo : AppointmentInfo
    {
        public long RentalObjectId { get; set; }

        public DateTime End { get; set; }

        public string AccountInfo { get; set; }

        public string ContactInfo { get; set; }

        public string ProjectInfo { get; set; }

        public string RentalObjectInfo { get; set; }

    }
}
