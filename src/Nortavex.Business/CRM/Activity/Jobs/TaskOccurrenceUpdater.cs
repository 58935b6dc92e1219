/*
 * Copies the current field values of a recurrence onto each task activity generated from it, in
 * one SQL UPDATE run through a transactional script. After the update, the same rows are selected
 * into a named result set and fed to a per-row mutation step for the task object type. The write
 * and its follow-up therefore run in one execution.
 */
using System.Diagnostics;
using static Nortavex.Business.Constants.Activities;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using BW2Browser = OblaTec.BW2Browser;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    public class TaskOccurrenceUpdater
    {
        private static readonly TraceSource ts = new TraceSource("Connectivity.Calendar");
        private readonly BW2Browser.Portal portal;

        public TaskOccurrenceUpdater(BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        public void ProcessRecurrence(ItemUniqueId recurrenceUniqueId)
        {
            // @Now is read once, so every row is judged against the same moment. Reminders are
            // recomputed only for occurrences starting at or after it: a 10:00 start with a
            // 15-minute recurrence reminder gives 09:45, while past occurrences keep theirs.
            // Remarks become NULL when empty. They are stored as single-byte text when they begin
            // with {\rtf (the doubled brace escapes the interpolation), and otherwise get a fixed
            // two-byte prefix before their Unicode bytes.
            var sql = $@"DECLARE @Now datetime = GETDATE();
UPDATE terpActivities SET
 Activity_Subject=Recurrence_Subject
, Activity_Priority_Dimension_ID=Recurrence_Priority_Dimension_ID
, Activity_Flag_Dimension_ID=Recurrence_Flag_Dimension_ID
, Activity_Account_ID=Recurrence_Account_ID
, Activity_AccountContact_ID=Recurrence_AccountContact_ID
, Activity_Project_ID=Recurrence_Project_ID
, Activity_ProjectTask_ID=Recurrence_ProjectTask_ID
, Activity_Resource_ID=Recurrence_Resource_ID
, Activity_PersonnelContact_ID=Recurrence_PersonnelContact_ID
, Activity_AssignedTo_Personnel_ID=Recurrence_Personnel_ID
, Activity_AssignedTo_Team_ID=Recurrence_AssignedTo_Team_ID
, Activity_ShowTimeAs_Dimension_ID=Recurrence_ShowTimeAs_Dimension_ID
, Activity_Private_Dimension_ID=Recurrence_Private_Dimension_ID
, Activity_Keywords=Recurrence_Keywords
, Activity_Location=Recurrence_Location
, Activity_DateReminder=CASE WHEN Activity_DateStart >= @Now THEN DATEADD(minute, -1*Recurrence_DateReminder, Activity_DateStart) ELSE Activity_DateReminder END
, Activity_Remarks=CASE WHEN Recurrence_Remarks='' THEN NULL WHEN Recurrence_Remarks LIKE '{{\rtf%' THEN CAST(CAST(Recurrence_Remarks AS VARCHAR(MAX)) AS VARBINARY(MAX)) ELSE 0xFFFE+CAST(Recurrence_Remarks AS VARBINARY(MAX)) END
, Activity_AssignedFrom_Personnel_ID=Recurrence_AssignedFrom_Personnel_ID
, Activity_Status_Dimension_ID=Recurrence_Status_Dimension_ID
FROM terpActivities
JOIN terpRecurrences ON Recurrence_ID=Activity_Recurrence_ID
WHERE Activity_Recurrence_ID = {recurrenceUniqueId.Id}
AND Activity_BOID = {Constants.Activities.Objects.Task.Id}";
            using (var script = portal.CreateTransactionalDBScript())
            {
                script.AddSQL(sql);
                // Selects the same task rows the UPDATE touched; the result set is named UPD so
                // the next line can refer to it.
                script.AddSelect("UPD", $"SELECT Activity_ID, Activity_BOID FROM terpActivities WHERE Activity_Recurrence_ID = {recurrenceUniqueId.Id} AND Activity_BOID = {Constants.Activities.Objects.Task.Id}");
                // The placeholder is resolved per row from column 0 of UPD, which is Activity_ID,
                // so this must come after the select.
                script.AddWriteMutationsForEach($"[{{ForEach.ResultSet.UPD.0}}]", Constants.Activities.Objects.Task.Id);
                ts.Information($"Updating items for recurring task {recurrenceUniqueId.Id}");
                script.Execute();
            }
        }
    }
}
