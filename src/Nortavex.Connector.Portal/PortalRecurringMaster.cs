using System;
using System.Data;

using static Nortavex.Business.Constants;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.Recurrence;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// A wrapper of a data row that represents the master appointment item of a recurring pattern.
    /// </summary>
    public class PortalRecurringMaster : PortalActivityItem
    {
        /// <summary>
        /// Creates a new instance from the specified raw data.
        /// </summary>
        /// <param name="rawDataBase">The raw data base.</param>
        public PortalRecurringMaster(PortalRawDataBase rawDataBase) : base(rawDataBase)
        {
            // Recurrence stays null when the pattern column is absent from the data.
            if (rawDataBase.Table.Columns[FieldNames.RecurringMaster.PatternId])
                Recurrence = RecurrenceFactory.CreateRecurrence(RawData.Table, RawData.RowIndex, Portal);
            var recurring_ID = rawDataBase.GetLong(FieldNames.RecurringMaster.Recurring_ID);
            long recurringMasterId = 0;
            // Uid of "root"/master appointment
            if (rawDataBase.Table.Columns[FieldNames.RecurringMaster.Recurrence_Master_Recurrence_ID])
                recurringMasterId = rawDataBase.GetLong(FieldNames.RecurringMaster.Recurrence_Master_Recurrence_ID);
            // Without a parent recurrence id, this recurrence is treated as its own root. For
            // example, id 12 with parent 0 gives the UID parts (12, 12).
            if (recurringMasterId == 0)
                recurringMasterId = recurring_ID;
            // For Exceptions the UID has to be retreived from the root appointment.
            // That's where the extended Property is stored.
            string recurrenceCalendarUid = null;
            // A stored UID is read only if the column exists, because partial data may not include
            // it.
            if (rawDataBase.Table.Columns[FieldNames.RecurringMaster.CalendarUid])
            {
                recurrenceCalendarUid = rawDataBase.GetStringRemoveInvalidChars(FieldNames.RecurringMaster.CalendarUid);
            }
            // An empty or missing stored UID is replaced by one derived from the portal GUID and
            // the ids.
            if (String.IsNullOrEmpty(recurrenceCalendarUid))
            {
                recurrenceCalendarUid = new CalendarUid(Portal.GUID, recurringMasterId, recurring_ID).ToString();
            }
            
            InvitationUid = recurrenceCalendarUid;
        }

        /// <summary>
        /// Tries to create a new instance of <see cref="PortalRecurringMaster"/> from the specified data.
        /// </summary>
        /// <param name="rawDataBase"></param>
        /// <returns>A new instance or <c>null</c> if the data doesn't contain an appointment master item.</returns>
        public new static PortalRecurringMaster TryCreate(PortalRawDataBase rawDataBase)
        {
            return rawDataBase.Boid == Activities.Objects.AppointmentRecurrence.Id ? new PortalRecurringMaster(rawDataBase) : null;
        }

        /// <summary>
        /// Parses the importance.
        /// </summary>
        /// <param name="rawDataBase">The raw data base.</param>
        protected override Importance ParseImportance(PortalRawDataBase rawDataBase)
        {
            // Deleted masters report Normal importance instead of reading the recurrence fields.
            return IsDeleted ? Connector.Portal.Importance.Normal : ParseImportance(rawDataBase.GetLong("Recurrence_Priority_Dimension_ID"));
        }

        /// <summary>
        /// Parses the sensitivity.
        /// </summary>
        /// <param name="rawDataBase">The raw data base.</param>
        protected override Sensitivity ParseSensitivity(PortalRawDataBase rawDataBase)
        {
            // Deleted masters report Public sensitivity for the same reason.
            return IsDeleted ? Connector.Portal.Sensitivity.Public : ParseSensitivity(rawDataBase.GetLong("Recurrence_Private_Dimension_ID"));
        }

        /// <summary>
        /// Gets the subject.
        /// </summary>
        /// <value>The subject.</value>
        public override string Subject => RawData.GetStringRemoveInvalidChars("Recurrence_Subject");

        /// <summary>
        /// Gets the body.
        /// </summary>
        /// <value>The body.</value>
        public override string Body => RawData.GetString("Recurrence_Remarks");

        /// <summary>
        /// Returns <c>true</c> if the current user has read the item, <c>false</c> if not.
        /// </summary>
        /// <value><c>true</c> if this instance is read; otherwise, <c>false</c>.</value>
        public override bool IsRead => false;

        /// <summary>
        /// Returns <c>true</c> if the item has been deleted, <c>false</c> if not.
        /// </summary>
        /// <value><c>true</c> if this instance is deleted; otherwise, <c>false</c>.</value>
        public override bool IsDeleted
        {
            get
            {
                // A master counts as deleted when its data has no subject column; no deletion flag
                // is read.
                if (RawData.Table.Columns[FieldNames.RecurringMaster.Subject])
                    return false;
                return true;
            }
        }

        /// <summary>
        /// Gets the account id.
        /// </summary>
        /// <value>The account id.</value>
        public override long AccountId => RawData.GetLong("Recurrence_Account_ID");

        /// <summary>
        /// Gets the contact id.
        /// </summary>
        /// <value>The contact id.</value>
        public override long ContactId => RawData.GetLong("Recurrence_AccountContact_ID");

        /// <summary>
        /// Gets the project id.
        /// </summary>
        /// <value>The project id.</value>
        public override long ProjectId => RawData.GetLong("Recurrence_Project_ID");

        /// <summary>
        /// Gets the assigned to personnel id.
        /// </summary>
        /// <value>The assigned to personnel id.</value>
        public override long AssignedToPersonnelId => RawData.GetLong("Recurrence_Personnel_ID");

        /// <summary>
        /// Gets the assigned to team id.
        /// </summary>
        /// <value>The assigned to team id.</value>
        public override long AssignedToTeamId => RawData.GetLong("Recurrence_AssignedTo_Team_ID");

        /// <summary>
        /// Gets the security dimension id.
        /// </summary>
        /// <value>The security dimension id.</value>
        public override long PrivateDimensionId => RawData.GetLong("Recurrence_Private_Dimension_ID");

        /// <summary>
        /// Gets the start date.
        /// </summary>
        /// <value>The start date.</value>
        public DateTime StartDate => RawData.GetDate("Recurrence_DateStart");

        /// <summary>
        /// Gets the end date.
        /// </summary>
        /// <value>The end date.</value>
        public DateTime EndDate => RawData.GetDate("Recurrence_DateEnd");

        /// <summary>
        /// Gets a value indicating whether this instance is an all-day event.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if this instance is all-day; otherwise, <c>false</c>.
        /// </value>
        public bool IsAllDay => RawData.GetBoolean("Recurrence_IsAllDay");

        /// <summary>
        /// Gets the start time of the day.
        /// </summary>
        public DateTime StartTime => RawData.GetDate("Recurrence_TimeStart");

        /// <summary>
        /// Gets the end time of the day.
        /// </summary>
        public DateTime EndTime => RawData.GetDate("Recurrence_TimeEnd");

        /// <summary>
        /// Gets the location.
        /// </summary>
        /// <value>The location.</value>
        public string Location => RawData.GetStringRemoveInvalidChars("Recurrence_Location");

        /// <summary>
        /// Gets the reminder minutes before start.
        /// </summary>
        /// <value>The reminder minutes before start.</value>
        public int? ReminderMinutesBeforeStart
        {
            get
            {
                // A value of 0 means no reminder and is returned as null.
                int reminder = RawData.GetInteger("Recurrence_DateReminder");
                return reminder != 0
                           ? reminder
                           : (int?) null;
            }
        }

        /// <summary>
        /// Gets the free busy status.
        /// </summary>
        /// <value>The free busy status.</value>
        public FreeBusyStatus FreeBusyStatus => GetFreeBusyStatus(RawData.GetLong("Recurrence_ShowTimeAs_Dimension_ID"));

        /// <summary>
        /// Gets the recurrence.
        /// </summary>
        /// <value>The recurrence.</value>
        public Recurrence Recurrence { get; private set; }

        /// <summary>
        /// Gets the invitation UID.
        /// </summary>
        public string InvitationUid { get; private set; }
    }
}
