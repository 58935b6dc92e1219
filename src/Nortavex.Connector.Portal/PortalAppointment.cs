/*
 * Builds an appointment view from one raw data row, reading its dates, reminder, location,
 * processing minutes, free/busy, invitation and status fields once in the constructor. Whether it
 * is a meeting and who attends are fetched from the portal by master activity id only when first
 * asked. Instances come from TryCreate, which returns null unless the row's Boid is the
 * appointment object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.Connector.Portal.Enums;
using static Nortavex.Business.Constants.Activities;

namespace Nortavex.Connector.Portal
{
    public class PortalAppointment : PortalActivityItem
    {
        /// <summary>
        /// Created in the constructor with the resolved master id. The attendee load runs on the
        /// first read of IsMeeting or AttendeeIds, and its result is reused for every later read.
        /// </summary>
        private readonly Lazy<MeetingData> meetingData;

        protected PortalAppointment(PortalRawDataBase rawDataBase) : base(rawDataBase)
        {
            StartDate = rawDataBase.GetDate("Activity_DateStart");
            EndDate = rawDataBase.GetDate("Activity_DateEnd");
            IsAllDay = rawDataBase.GetBoolean("Activity_IsAllDay");
            PreProcessingMinutes = rawDataBase.GetInteger("Activity_PreProcessingMinutes");
            PostProcessingMinutes = rawDataBase.GetInteger("Activity_PostProcessingMinutes");
            var reminder = rawDataBase.GetDate("Activity_DateReminder");
            if (reminder > DateTime.MinValue)
                ReminderDate = reminder;

            Location = rawDataBase.GetStringRemoveInvalidChars("Activity_Location");

            var activityId = rawDataBase.GetLong("Activity_ID");
            var masterActivityId = rawDataBase.GetLong("Activity_Master_Activity_ID");
            // A row is an attendee copy when it points to a different master. Activity 42 with
            // master 40 is an attendee appointment; master 0 or master 42 is not.
            IsAttendeeAppointment = masterActivityId != 0 && masterActivityId != activityId;

            // Master id 0 means the row is its own master, so the lazy attendee lookup and the
            // fallback UID use the activity's own id.
            if (masterActivityId == 0)
            {
                masterActivityId = activityId;
            }

            this.meetingData = new Lazy<MeetingData>(() => new MeetingData(masterActivityId, this.Portal));

            var calendarUid = rawDataBase.GetStringRemoveInvalidChars("CalendarActivity_CalendarUID");
            // When no calendar UID is stored, one is composed from the portal GUID and the master
            // and activity ids.
            if (string.IsNullOrEmpty(calendarUid))
            {
                calendarUid = new CalendarUid(Portal.GUID, masterActivityId, activityId).ToString();
            }

            InvitationUid = calendarUid;

            FreeBusyStatus = GetFreeBusyStatus(RawData.GetLong("Activity_ShowTimeAs_Dimension_ID"));
            // Declined and closed are exact matches against one invitation-status dimension and
            // one status dimension; any other dimension leaves them false.
            IsDeclined = RawData.GetLong("CalendarActivity_InvitationStatus_Dimension_ID") == Dimensions.AppointmentInvitationStatusDeclined.Id;
            IsClosed = RawData.GetLong("Activity_Status_Dimension_ID") == Dimensions.AppointmentStatusCompleted.Id;
            // The raw integer is cast straight to the enum, so a value with no named member is
            // kept as an unnamed enum value.
            Source = (ActivitySource)RawData.GetInteger("CalendarActivity_Source");
        }
        
        public DateTime StartDate { get; private set; }
        public DateTime EndDate { get; private set; }
        public bool IsAllDay { get; private set; }
        public DateTime? ReminderDate { get; private set; }
        public string Location { get; private set; }
        public string InvitationUid { get; protected set; }
        public FreeBusyStatus FreeBusyStatus { get; private set; }
        public int PreProcessingMinutes { get; private set; }
        public int PostProcessingMinutes { get; private set; }
        public bool IsDeclined { get; private set; }
        public bool IsClosed { get; private set; }
        public bool IsMeeting => this.meetingData.Value.IsMeeting;
        public bool IsAttendeeAppointment { get; private set; }
        public IEnumerable<long> AttendeeIds => this.meetingData.Value.AttendeeIds;
        public ActivitySource Source { get; private set; }

        public static PortalAppointment TryCreate(PortalRawDataBase rawDataBase)
        {
            if (rawDataBase.Boid != Objects.Appointment.Id)
            {
                return null;
            }

            return new PortalAppointment(rawDataBase);
        }

        public override string ToString()
        {
            return $"Appointment [{Subject}] start [{StartDate:yyyy-MM-dd HH:mm}] end [{EndDate:yyyy-MM-dd HH:mm}], id [{Id}]";
        }

        private class MeetingData
        {
            public MeetingData(long masterActivityId, OblaTec.BW2Browser.Portal portal)
            {
                var attendees = Appointment.LoadAllAttendees(portal, masterActivityId);
                // Only more than one attendee counts as a meeting. With zero or one attendee,
                // IsMeeting stays false and AttendeeIds stays null.
                if (attendees.Count > 1)
                {
                    this.IsMeeting = true;
                    // ToArray fixes the attendee ids at load time.
                    this.AttendeeIds = attendees.Select(x => x.RelatedItemUniqueId.Id).ToArray();
                }
            }

            public bool IsMeeting { get; }
            public IEnumerable<long> AttendeeIds { get; }
        }
    }
}
