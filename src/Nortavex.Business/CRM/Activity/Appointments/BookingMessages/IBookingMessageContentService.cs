/*
 * Builds email content for a booking message from its source data.
 */
using Nortavex.Business.Common;

namespace Nortavex.Business.CRM.Activity.Appointments.BookingMessages
{
    public interface IBookingMessageContentService
    {
        EmailMessageContent GetRequestContent(BookingMessageSource source);
    }
}
