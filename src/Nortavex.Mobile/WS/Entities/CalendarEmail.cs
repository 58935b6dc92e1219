/*
 * Extends Email with the event data of the invitation or reply. dtstart and dtend are
 * non-nullable, so a message without them carries DateTime's default value, and four enums hold
 * method, statuses and role.
 */
using System;
using Nortavex.Mobile.Entities;

namespace Nortavex.WS.Entities
{
    /// <summary>
    /// An e-mail that carries a calendar invitation or reply.
    /// </summary>
    public class CalendarEmail : Email
    {
        public string calendarUid;
        public DateTime dtstart;
        public DateTime dtend;
        public string location;
        public string organizer;
        public string summary;
        public CalendarEmailMethod calendarMethod;
        public CalendarEmailParticipcationStatus participationStatus;
        public CalendarEmailParticipcationRole participationRole;
        public CalendarEmailStatus calendarStatus;
    }
}
