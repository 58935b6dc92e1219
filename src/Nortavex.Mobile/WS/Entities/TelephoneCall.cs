/*
 * Holds one telephone call's data in public fields. It has the same fields as Task plus a phone
 * string, so start and reminderDue are nullable and related records are TitleListItem references.
 */
using System;

namespace Nortavex.WS.Entities
{
    public class TelephoneCall
    {
        public long id;
        public long modified;
        public string phone;
        public string subject;
        public DateTime? start;
        public DateTime? reminderDue;
        public string remarks;
        public TitleListItem address;
        public TitleListItem contact;
        public TitleListItem project;
        public TitleListItem projectTask;
        public TitleListItem sensitivity;
        public TitleListItem employee;
        public bool isClosed;
        public ExtendedProperties extProperties;
    }
}
