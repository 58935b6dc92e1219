/*
 * Creates occurrences for every top-level task and appointment series that overlaps the
 * OccurrenceCreator's generation window. OnExecute builds the creator, asks it for the window, and
 * loads the matching series ids with both of their BOIDs. It then passes each id to the creator,
 * which works out the window again for itself. Cancellation marks the run as interrupted without
 * rescheduling, while any other failure is recorded and the job is still rescheduled.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    /// <summary>
    /// Creates upcoming occurrences for all top-level task and appointment series that overlap the
    /// generation window.
    /// </summary>
    public class CreateOccurrencesJob : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Connectivity.Calendar");
        /// <summary>
        /// Assigned at the start of each OnExecute. ProcessRecurrences relies on it being set.
        /// </summary>
        private OccurrenceCreator occurrenceCreator;

        public override void OnExecute()
        {
            base.OnExecute();

            occurrenceCreator = new OccurrenceCreator(Portal);

            try
            {
                // This window only filters which series are loaded. Each ProcessRecurrence call
                // computes its own window, so the two match unless the day changes during the run.
                var interval = occurrenceCreator.GetGenerationInterval();

                IReadOnlyList<ItemUniqueId> recurrenceUniqueIds = LoadRecurrences(interval);

                ProcessRecurrences(recurrenceUniqueIds);

                RescheduleFromNow = GetDefaultRescheduleFromNow();
            }
            catch (BW2JobCancelledException)
            {
                // No RescheduleFromNow is set on this path.
                Status = ResultCode.Interrupted;
            }
            catch (Exception ex)
            {
                ts.Error(ex, "Failed to execute CreateOccurrencesJob");
                // Reporting is wrapped in its own try so that a failure here does not skip the
                // reschedule below.
                try
                {
                    Results["Exception"] = ex.ToString();
                    Results["Exception.StackTrace"] = ex.StackTrace;
                    UpdateJob(ex.Message, JobNotificationIconID: JobNotificationIcon.ID.Error);
                }
                catch
                {
                }

                RescheduleFromNow = GetDefaultRescheduleFromNow();
            }
        }

        private void ProcessRecurrences(IEnumerable<ItemUniqueId> recurrenceUniqueIds)
        {
            // One failing series is logged and skipped so the others still get occurrences.
            foreach (var recurrenceUniqueId in recurrenceUniqueIds)
            {
                try
                {
                    occurrenceCreator.ProcessRecurrence(recurrenceUniqueId);
                }
                catch (Exception ex)
                {
                    ts.Error(ex, $"Failed to generate occurrences for recurrence {recurrenceUniqueId}");
                }

                // Progress is reported after each series, whether it succeeded or failed.
                UpdateJob("Processing");
            }

            UpdateJob("Completed");
        }

        /// <summary>
        /// Example with a window from the 1st to the 3rd: a series starting on the 2nd with no end
        /// is included. A series starting exactly on the 3rd is excluded, because the comparison is
        /// strict. Each returned id keeps its own BOID, which ProcessRecurrence uses to open the
        /// right item type.
        /// </summary>
        private IReadOnlyList<ItemUniqueId> LoadRecurrences(Nortavex.DateTimeInterval interval)
        {
            // Overlap test: the series starts before the window ends and either ends on or after
            // its start or has no end. Child series with a master are excluded.
            string sql = $@"SELECT Recurrence_ID, Recurrence_BOID
FROM terpRecurrences
WHERE Recurrence_DateStart < {BusinessProperty.GetTimeStamp(interval.End, DateFormat.GeneralDate)}
AND (Recurrence_DateEnd >= {BusinessProperty.GetTimeStamp(interval.Start, DateFormat.GeneralDate)} OR Recurrence_NoEndDate = 1)
AND Recurrence_Master_Recurrence_ID IS NULL
AND Recurrence_BOID IN ({Constants.Activities.Objects.TaskRecurrence.Id}, {Constants.Activities.Objects.AppointmentRecurrence.Id})";

            var dataTable = Portal.GetTable(sql);

            return dataTable.GetTableRows().Select(r => new ItemUniqueId(r.AsInt64("Recurrence_ID"), r.AsInt64("Recurrence_BOID"))).ToList();
        }
    }
}
