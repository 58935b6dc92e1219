using System;

using Nortavex.Business.CRM.Activity;
using static Nortavex.Business.Constants;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// A wrapper of a appointment item that is part of a recurring pattern.
    /// </summary>
    public class PortalAppointmentOccurrence : PortalAppointment
    {
        private PortalAppointmentOccurrence(PortalRawDataBase rawData) : base(rawData)
        {
            // This runs before the UID logic below, which relies on the id.
            RecurringMasterId = GetRecurringMasterId(rawData);

            // Exceptions e.g. "Cancel this occurence" will be delivered without the sensitivity flag.
            SensitivitySynchronized = false;

            // If the UID was stored as an extended property AND retrieved,
            // then use it, otherwise create a new one.
            if (String.IsNullOrEmpty(rawData.GetStringRemoveInvalidChars("CalendarActivity_CalendarUID")))
            {
                // A fresh UID is built only when no stored calendar UID was retrieved.
                var recurringMasterId = RecurringMasterId;
                // Is master Activity
                if(rawData.GetLong("Activity_Master_Activity_ID") == 0)
                    InvitationUid = new CalendarUid(Portal.GUID, 0, recurringMasterId).ToString();
                else
                {
                    // For a non-master activity, the parent recurrence id comes from the
                    // recurrence table so the UID links to the root series.
                    var parentRecurringMasterId = Convert.ToInt64(Portal.GetSQLValue("SELECT Recurrence_Master_Recurrence_ID FROM terpRecurrences WHERE Recurrence_ID = " + recurringMasterId));
                    InvitationUid = new CalendarUid(Portal.GUID, parentRecurringMasterId, recurringMasterId).ToString();
                }
            }
        }

        /// <summary>
        /// Gets the recurring master if available.
        /// Otherwise null.
        /// </summary>
        public PortalRecurringMaster RecurringMaster { get; private set; }

        /// <summary>
        /// Indicates if the appointments private dimension id has been synchronized.
        /// Exceptions e.g. "Cancel this occurence" will be delivered with an incorrect private flag.
        /// Thus we need to maintain this information.
        /// </summary>
        private bool SensitivitySynchronized { get; set; }

        /// <summary>
        /// The id of the recurring master.
        /// </summary>
        public long RecurringMasterId { get; private set; }

        /// <summary>
        /// The original start date of the occurrence.
        /// </summary>
        public DateTime OriginalStart => RawData.GetDate("CalendarActivity_DateOriginalStart");

        /// <summary>
        /// Tries to create a new instance of <see cref="PortalAppointmentOccurrence"/> from the specified data.
        /// </summary>
        /// <param name="rawDataBase"></param>
        /// <returns>A new instance or <c>null</c> if the data doesn't contain an appointment or appointment occurrence.</returns>
        public static PortalAppointmentOccurrence TryCreate(PortalRawDataBase rawDataBase)
        {
            // Only appointments that belong to a recurrence are occurrences. Plain appointments
            // return null.
            if (rawDataBase.Boid != Activities.Objects.Appointment.Id)
                return null;
            if (GetRecurringMasterId(rawDataBase) == 0)
                return null;
            return new PortalAppointmentOccurrence(rawDataBase);
        }

        /// <summary>
        /// Sets the recurring master part of the raw data.
        /// </summary>
        /// <param name="masterRawData">The master raw data.</param>
        public void SetRecurringMasterData(PortalRawDataBase masterRawData)
        {
            this.RecurringMaster = new PortalRecurringMaster(masterRawData);
        }

        private static long GetRecurringMasterId(PortalRawDataBase rawData)
        {
            long recurringId = 0;
            // Deleted items keep their recurrence id only inside the recycle properties string.
            // For example, "...;Activity_Recurrence_ID=25803;" yields 25803. With no trailing ';'
            // the rest of the string is used, and text that does not parse yields 0.
            if (rawData.GetBoolean("Activity_RecycleBin"))
            {
                // Try to parse the recycle bin properties
                var recycleProps = rawData.GetString("Activity_RecycleProperties");

                // Example: "Activity_StatusOverdue=1;Activity_RecycleBin=1;Activity_Recurrence_ID=25803;"
                const string findMe = "Activity_Recurrence_ID=";
                var start = recycleProps.IndexOf(findMe, StringComparison.InvariantCultureIgnoreCase);
                if (start >= 0)
                {
                    start += findMe.Length;
                    var end = recycleProps.IndexOf(';', start);
                    if (!long.TryParse(end > start ? recycleProps.Substring(start, end - start) : recycleProps.Substring(start), out recurringId))
                        recurringId = 0;
                }
            }
            else
                recurringId = rawData.GetLong("Activity_Recurrence_ID");
            return recurringId;
        }

        /// <summary>
        /// Gets the index this occurence has in the recurring pattern.
        /// </summary>
        /// <returns>The index.</returns>
        /// <exception cref="ReplicationException">If an index could not be determined.</exception>
        public int GetOccurrenceIndex()
        {
            // Only the date is used, so the index does not depend on the time of day.
            var origStart = OriginalStart.Date;
            var recurrence = RecurringMaster.Recurrence;
            int index;
            try
            {
                index = recurrence.CalculateOccurrenceIndex(origStart);
            }
            catch (ArgumentException ex)
            {
                // The argument error is rethrown as a ReplicationException carrying the subject
                // and date.
                throw new ReplicationException(string.Format("Index for occurrence [{0}] on [{1:yyyy-MM-dd}] cannot be determined: {2}",
                                                       Subject, origStart, ex.Message));
            }
            PortalItem.Trace.Verbose0("Occurrence on [{0:yyyy-MM-dd}] has index [{1}]. Pattern [{2}], start [{3:yyyy-MM-dd}], interval [{4}], subject [{5}]", origStart, index,
                                     recurrence.GetType().Name, recurrence.StartDate, recurrence.Interval, Subject);
            return index;
        }

        /// <summary>
        /// Gets a value indicating whether this instance is an occurrence exception.
        /// Exception if start is different or any other data was modified.
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if this instance is occurrence exception; otherwise, <c>false</c>.
        /// </returns>
        public bool IsOccurrenceException()
        {
            // Checks stop at the first difference. A moved start counts as an exception without
            // being traced.
            if (OriginalStart != StartDate)
                return true;

            if (RecurringMaster.Subject != Subject)
            {
                PortalItem.Trace.Verbose0("Occurrence is an exception due to a different subject");
                return true;
            }
            if (RecurringMaster.Body != Body)
            {
                PortalItem.Trace.Verbose0("Occurrence is an exception due to a different body");
                return true;
            }
            if (RecurringMaster.Location != Location)
            {
                PortalItem.Trace.Verbose0("Occurrence is an exception due to a different location");
                return true;
            }
            // Sensitivity is ignored while SensitivitySynchronized is false, which the constructor
            // sets.
            if (RecurringMaster.Sensitivity != Sensitivity && SensitivitySynchronized)
            {
                PortalItem.Trace.Verbose0("Occurrence is an exception due to a different private id");
                return true;
            }
            if (RecurringMaster.Importance != Importance)
            {
                PortalItem.Trace.Verbose0("Occurrence is an exception due to a different priority id");
                return true;
            }
            // Only the time of day is compared with the pattern times.
            if (RecurringMaster.Recurrence.StartTime != StartDate.TimeOfDay)
            {
                PortalItem.Trace.Verbose0("Occurrence is an exception due to a different start time");
                return true;
            }
            if (RecurringMaster.Recurrence.EndTime != EndDate.TimeOfDay)
            {
                PortalItem.Trace.Verbose0("Occurrence is an exception due to a different end time");
                return true;
            }
            return false;
        }
    }
}
