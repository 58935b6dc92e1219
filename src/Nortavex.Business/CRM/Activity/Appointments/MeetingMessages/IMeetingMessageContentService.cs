/*
 * Builds email content for meeting requests and for meeting responses from their source data.
 */
using Nortavex.Business.Common;

namespace Nortavex.Business.CRM.Activity.Appointments.MeetingMessages
{
    public interface IMeetingMessageContentService
    {
        EmailMessageContent GetRequestContent(MeetingRequestSource source);
        EmailMessageContent GetResponseContent(MeetingResponseSource source);
    }
}
