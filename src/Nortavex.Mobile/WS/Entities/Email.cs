/*
 * Holds one email's data in public fields with no logic. Related records such as address, contact,
 * project, task, sensitivity and team are TitleListItem references, and extProperties carries
 * further named properties as a string-to-string dictionary.
 */
using System;

namespace Nortavex.WS.Entities
{
    public class Email
    {
        public long id;
        public long modified;
        public string subject;
        public DateTime date;
        public string body;
        public bool bodyChanged;
        public string to;
        public string cc;
        public string bcc;
        public string from;
        public TitleListItem address;
        public TitleListItem contact;
        public TitleListItem project;
        public TitleListItem projectTask;
        public TitleListItem sensitivity;
        public TitleListItem team;
        public bool isClosed;
        public ExtendedProperties extProperties;
    }
}
