using System.Text;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Provides ways to extract the body of a portal appointment item.
    /// </summary>
    public class AppointmentBodyConverter : ActivityBodyConverter<PortalAppointment>
    {
        /// <summary>
        /// Determines whether additional text about the activity has to be appended.
        /// </summary>
        /// <param name="activity">The activity.</param>
        /// <returns>
        /// 	<c>true</c> if additional text has to be appended; otherwise, <c>false</c>.
        /// </returns>
        protected override bool ActivityHasAdditionalInformation(PortalAppointment activity)
        {
            // Meetings always get a block so their attendee list is shown, even without a project
            // or account.
            return base.ActivityHasAdditionalInformation(activity) || activity.IsMeeting;
        }

        /// <summary>
        /// Appends additional text about an activity, e.g. information about a meeting.
        /// </summary>
        /// <param name="activity">The activity.</param>
        /// <param name="text">The text.</param>
        protected override void AppendAdditionalText(PortalAppointment activity, StringBuilder text)
        {
            // Call base first
            base.AppendAdditionalText(activity, text);

            // Add attendees
            if (activity.IsMeeting)
            {
                // Two breaks leave a blank line between the base information and the attendee
                // list.
                AppendLine(text);
                AppendLine(text);
                text.Append(Portal.Translation.GetFieldCurrentCaption("CalendarMail.BodyPrefixAttendees")).Append(':');
                AppendLine(text);
                // Attendees the cache does not know are listed as "Unknown: " followed by their id
                // instead of being skipped.
                foreach (var attendeeId in activity.AttendeeIds)
                {
                    // Cache must give us the attendee
                    if (Portal.Cache.CacheExists(attendeeId))
                        text.Append(Portal.Cache.GetItemTextMedium(attendeeId));
                    else
                        text.Append("Unknown: ").Append(attendeeId);
                    AppendLine(text);
                }
            }
        }
    }
}
