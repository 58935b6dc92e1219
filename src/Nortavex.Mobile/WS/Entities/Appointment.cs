/*
 * Web-service data shape of an appointment with public fields only. Related items are referenced
 * as TitleListItem values, and nullable times and minutes let a value be absent.
 */
using System;
using Nortavex.Mobile.Entities;

namespace Nortavex.WS.Entities
{
    public class Appointment
    {
        public long id;
        public long modified;
        public string subject;
        public string place;
        public DateTime? start;
        public DateTime? end;
        public AppointmentType appointmentType;
        public DateTime? reminderDue;
        public string remarks;
        public TitleListItem address;
        public TitleListItem contact;
        public TitleListItem project;
        public TitleListItem projectTask;
        public TitleListItem sensitivity;
        public TitleListItem employee;
        public bool isClosed;
        /// <summary>
        /// Nullable, so a missing value stays distinct from every defined show-as kind.
        /// </summary>
        public AppointmentShowAsType? showAs;
        public int? preprocessingMinutes;
        public int? postprocessingMinutes;
        public bool isAllDay;
        public ExtendedProperties extProperties;
    }
}
