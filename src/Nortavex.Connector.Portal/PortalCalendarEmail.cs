using static Nortavex.Business.Constants;
using Nortavex.Business.CRM.Activity;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// A representation of an calendar email.
    /// </summary>
    public class PortalCalendarEmail : PortalEmail
    {
        private PortalCalendarEmail(PortalRawDataBase rawDataBase) : base(rawDataBase)
        {
            InvitationUid = rawDataBase.GetStringRemoveInvalidChars("CalendarMail_UID");
            CalendarInvitationMethod calendarInvitationMethod;
            // Parsing ignores case. A missing or unknown method leaves the enum default.
            if (System.Enum.TryParse(rawDataBase.GetString("CalendarMail_Method"), true,
                                     out calendarInvitationMethod))
                CalendarInvitationMethod = calendarInvitationMethod;
        }

        /// <summary>
        /// Gets or sets the invitation UID.
        /// </summary>
        public string InvitationUid { get; set; }

        /// <summary>
        /// Gets or sets the method in the invitation.
        /// </summary>
        public CalendarInvitationMethod CalendarInvitationMethod { get; set; }

        /// <summary>
        /// Tries to create a new instance of <see cref="PortalCalendarEmail"/> from the specified data.
        /// </summary>
        /// <param name="rawDataBase"></param>
        /// <returns>A new instance or <c>null</c> if the data doesn't contain an calendar email.</returns>
        public new static PortalCalendarEmail TryCreate(PortalRawDataBase rawDataBase)
        {
            // Any item type other than a calendar e-mail returns null.
            return rawDataBase.Boid == Activities.Objects.CalendarEmail.Id
                ? new PortalCalendarEmail(rawDataBase)
                : null;
        }

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents this instance.
        /// </summary>
        /// <returns>
        /// A <see cref="System.String"/> that represents this instance.
        /// </returns>
        public override string ToString()
        {
            return string.Format("Calendar Email [{0}] from [{1}] to [{2}], id [{3}]", Subject, From, To, Id);
        }
    }
}
