/*
 * Generates calendar emails from queued meeting commands, with one method each for cancellations,
 * invitations and a reply.
 */
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;

namespace Nortavex.Business.CRM.Activity
{
    public interface ICalendarEmailService
    {
        void GenerateCancellations(QueueMeetingCancellationCommand command);
        void GenerateInvitations(QueueMeetingRequestCommand command);
        void GenerateReply(QueueMeetingResponseCommand command);
    }
}
