/*
 * Builds a telephone call view from one raw data row: task status, destination from the To column,
 * start date, and optional reminder and end dates. TryCreate returns null for rows whose Boid is
 * not the telephone call object.
 */
using System;
using Nortavex.Business.CRM.Activity;
using static Nortavex.Business.Constants.Activities.Objects;

namespace Nortavex.Connector.Portal
{
    public class PortalPhoneCall : PortalActivityItem
    {
        private PortalPhoneCall(PortalRawDataBase rawDataBase) : base(rawDataBase)
        {
            TaskStatus = ParseTaskStatus(rawDataBase);
            Destination = rawDataBase.GetStringRemoveInvalidChars("Activity_To");
            StartDate = rawDataBase.GetDate("Activity_DateStart");

            var reminder = rawDataBase.GetDate("Activity_DateReminder");
            // The reminder and end date stay null unless the row holds a date other than
            // DateTime.MinValue, which is also default(DateTime).
            if (reminder > DateTime.MinValue)
                ReminderDate = reminder;

            var end = rawDataBase.GetDate("Activity_DateEnd");
            if (end != default(DateTime))
                EndDate = end;
        }
        
        public DateTime StartDate { get; private set; }
        public DateTime? EndDate { get; private set; }
        public DateTime? ReminderDate { get; private set; }
        public TaskStatus TaskStatus { get; private set; }
        public string Destination { get; private set; }

        public static PortalPhoneCall TryCreate(PortalRawDataBase rawDataBase)
        {
            if (rawDataBase.Boid == TelephoneCall.Id)
                return new PortalPhoneCall(rawDataBase);
            return null;
        }

        public override string ToString()
        {
            return $"Telephone call [{Subject}] on [{StartDate:yyyy-MM-dd HH:mm}], id [{Id}]";
        }
    }
}
