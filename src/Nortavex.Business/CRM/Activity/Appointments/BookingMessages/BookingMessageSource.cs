/*
 * Turns one of four booking commands into the data the booking e-mail renderer needs. Each public
 * constructor first copies the shared command fields through the private constructor, then sets
 * its MessageType. Only the update constructor also adds the original start and end.
 * LanguageNumber and Employee are not set here and stay 0 and null until the caller assigns them.
 */
using System;
using Nortavex.Business.CRM.Activity.Appointments.Booking;

namespace Nortavex.Business.CRM.Activity.Appointments.BookingMessages
{
    public class BookingMessageSource
    {
        /// <summary>
        /// The cast selects the private shared constructor instead of this one.
        /// </summary>
        public BookingMessageSource(QueueBookingCreatedCommand command) : this((QueueBookingCommand)command)
        {
            MessageType = BookingMessageType.Creation;
        }
        public BookingMessageSource(QueueBookingUpdatedCommand command) : this((QueueBookingCommand)command)
        {
            // Only updates carry original times; the other types leave them null, which makes the
            // renderer reuse the current times.
            OriginalStart = command.OriginalStartDate;
            OriginalEnd = command.OriginalEndDate;
            MessageType = BookingMessageType.Update;
        }
        public BookingMessageSource(QueueBookingCancellationCommand command) : this((QueueBookingCommand)command)
        {
            MessageType = BookingMessageType.Cancellation;
        }
        public BookingMessageSource(QueueBookingReminderCommand command) : this((QueueBookingCommand)command)
        {
            MessageType = BookingMessageType.Reminder;
        }
        private BookingMessageSource(QueueBookingCommand command)
        {
            Start = command.StartDate;
            End = command.EndDate;
            TimeZoneName = command.TimeZoneName;
            Location = command.Location;
            Subject = command.Subject;
            TokenGuid = command.TokenGuid;
        }
        public int LanguageNumber { get; set; }
        public DateTimeOffset Start { get; set; }
        public DateTimeOffset End { get; set; }
        public DateTimeOffset? OriginalStart { get; set; }
        public DateTimeOffset? OriginalEnd { get; set; }
        public string TimeZoneName { get; set; }
        public string Location { get; set; }
        public string Subject { get; set; }
        public AppointmentOrganizer Employee { get; set; }
        public BookingMessageType MessageType { get; set; }
        public Guid TokenGuid { get; set; }

    }
}
