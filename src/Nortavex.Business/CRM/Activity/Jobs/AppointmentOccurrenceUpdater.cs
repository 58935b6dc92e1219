/*
 * Pushes a recurring appointment's series fields onto its occurrences that are not exceptions,
 * then records edit mutations and posts an update server event for the same rows.
 * ProcessRecurrence queues the UPDATE, a SELECT named UPD, the per-row mutation step and the event
 * into one transactional script, then runs them together with Execute. The script is disposed
 * after execution.
 */
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    /// <summary>
    /// Copies the series fields onto every non-exception appointment occurrence of a recurrence and
    /// records edit mutations for them.
    /// </summary>
    public class AppointmentOccurrenceUpdater
    {
        /// <summary>
        /// The caller supplies the portal, and every script is created through it.
        /// </summary>
        private readonly Portal portal;
        private static readonly TraceSource ts = new TraceSource("Connectivity.Calendar");
        
        public AppointmentOccurrenceUpdater(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Only the Id of the recurrence is placed in the SQL text. In the interpolated verbatim
        /// string, the doubled brace becomes a literal one, so the LIKE pattern sent to SQL is
        /// {\rtf%. Remarks handling: empty series remarks become NULL, RTF text is cast to varchar
        /// and then to bytes, and any other text gets the two-byte 0xFFFE prefix in front of its
        /// bytes.
        /// </summary>
        public void ProcessRecurrence(ItemUniqueId recurrenceUniqueId)
        {
            // Reminders are recalculated only for occurrences that have not started yet; past ones
            // keep their reminder. Example: start 10:00 with a 15 minute series reminder gives
            // 09:45.
            string sqlCommand = $@"DECLARE @Now datetime = GETDATE();
UPDATE terpActivities SET
 Activity_Subject=Recurrence_Subject
, Activity_Priority_Dimension_ID=Recurrence_Priority_Dimension_ID
, Activity_Flag_Dimension_ID=Recurrence_Flag_Dimension_ID
, Activity_Account_ID=Recurrence_Account_ID
, Activity_AccountContact_ID=Recurrence_AccountContact_ID
, Activity_Project_ID=Recurrence_Project_ID
, Activity_ProjectTask_ID=Recurrence_ProjectTask_ID
, Activity_PersonnelContact_ID=Recurrence_PersonnelContact_ID
, Activity_MeetingType_Dimension_ID=Recurrence_MeetingType_Dimension_ID
, Activity_ShowTimeAs_Dimension_ID=Recurrence_ShowTimeAs_Dimension_ID
, Activity_Private_Dimension_ID=Recurrence_Private_Dimension_ID
, Activity_Keywords=Recurrence_Keywords
, Activity_Location=Recurrence_Location
, Activity_DateReminder=CASE WHEN Activity_DateStart >= @Now THEN DATEADD(minute, -1*Recurrence_DateReminder, Activity_DateStart) ELSE Activity_DateReminder END
, Activity_Remarks=CASE WHEN Recurrence_Remarks='' THEN NULL WHEN Recurrence_Remarks LIKE '{{\rtf%' THEN CAST(CAST(Recurrence_Remarks AS VARCHAR(MAX)) AS VARBINARY(MAX)) ELSE 0xFFFE+CAST(Recurrence_Remarks AS VARBINARY(MAX)) END
FROM terpActivities
JOIN terpRecurrences ON Recurrence_ID=Activity_Recurrence_ID
WHERE Activity_Recurrence_ID = {recurrenceUniqueId.Id}
AND Activity_BOID = {Constants.Activities.Objects.Appointment.Id}
AND Activity_IsRecurrenceException = 0";

            // Nothing reaches the database until Execute below, so the update, select, mutations
            // and event succeed or fail together.
            using (var script = portal.CreateTransactionalDBScript())
            {
                script.AddSQL(sqlCommand);
                
                // The select repeats the update's filter so that mutations and the server event
                // cover exactly the rows just updated.
                script.AddSelect("UPD", $@"SELECT Activity_ID, Activity_BOID
FROM terpActivities
WHERE Activity_Recurrence_ID = {recurrenceUniqueId.Id}
AND Activity_BOID = {Constants.Activities.Objects.Appointment.Id}
AND Activity_IsRecurrenceException = 0");

                // The placeholder refers to the UPD result set, whose first column is Activity_ID,
                // so one mutation is written for each updated occurrence.
                script.AddWriteMutationsForEach("[{ForEach.ResultSet.UPD.0}]", Constants.Activities.Objects.Appointment.Id);

                // The event is added to the same script, so it is posted only as part of this
                // execution.
                portal.PostServerEvent(script, ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.UPD.0}]", Constants.Activities.Objects.Appointment.Id.ToString(), long.MaxValue, long.MaxValue, "", "");

                // The trace is written before Execute, so it appears even when the script then
                // fails.
                ts.Information($"Updating items for recurring appointment {recurrenceUniqueId.Id}");
                script.Execute();
            }
        }
    }
}
