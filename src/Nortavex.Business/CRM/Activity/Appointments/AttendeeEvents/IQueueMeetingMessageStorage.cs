/*
 * Stores a meeting message command by adding it to a DBScript supplied by the caller.
 */
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents
{
    public interface IQueueMeetingMessageStorage
    {
        void AddCommand(DBScript dbs, QueueMeetingMessageCommand command);
    }
}
