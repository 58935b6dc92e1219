/*
 * Extends a title list item with the appointment fields a list row needs. Unlike Appointment,
 * times, show-as and minutes are non-nullable here, so absent values read as defaults.
 */
using System;
using Nortavex.Mobile.Entities;

namespace Nortavex.WS.Entities
{
    public class AppointmentTitleListItem : TitleListItem
    {
        public DateTime start;
        public DateTime end;
        public bool isRead;
        public AppointmentShowAsType showAs;
        public int preprocessingMinutes;
        public int postprocessingMinutes;
        public bool isClosed;
        public bool isAllDay;
        public string place;
        public TitleListItem sensitivity;
        public TitleListItem address;
    }
}
