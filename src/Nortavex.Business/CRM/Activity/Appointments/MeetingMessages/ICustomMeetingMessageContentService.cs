namespace Nortavex.Business.CRM.Activity.Appointments.MeetingMessages
{
    /// <summary>A customer's own IMeetingMessageContentService that another part registers in the container; when one is
    /// registered, Startup serves IMeetingMessageContentService with it in place of the built-in one.</summary>
    public interface ICustomMeetingMessageContentService : IMeetingMessageContentService
    {
    }
}
