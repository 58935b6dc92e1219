/*
 * Runs occurrence maintenance for a single recurrence identified by a guid in the job
 * configuration. It parses the Mode flags, resolves the guid to an id and BOID, and then runs the
 * creator, the remover and the type-specific updater as the flags request. Invalid configuration
 * throws ArgumentException out of OnExecute. Failures during the steps are logged and stored in
 * Results instead. The job never sets RescheduleFromNow.
 */
using System;
using System.Diagnostics;
using OblaTec.BW2Browser.JobEngine;
using static Nortavex.Business.Constants;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    /// <summary>
    /// Runs create, delete and/or update for one recurrence, chosen by the Mode flags in the job
    /// configuration.
    /// </summary>
    public class CreateOccurrencesOnSaveJob : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Connectivity.Calendar");

        public override void OnExecute()
        {
            base.OnExecute();

            OccurrenceJobMode mode;
            // Enum.Parse accepts comma-separated names such as "Create, Update". A null, empty or
            // unknown value ends up as the ArgumentException below, which quotes the raw setting.
            try
            {
                // Mode is a flags value, so one run can do several steps; they always run in the
                // order create, delete, update.
                mode = (OccurrenceJobMode)Enum.Parse(typeof(OccurrenceJobMode), GetConfigValue("Mode"));

            }
            catch
            {
                throw new ArgumentException("Failed to get mode from string [" + GetConfigValue("Mode") + "]");
            }

            ItemUniqueId recurrenceUniqueId;
            // An unknown guid or a failing BOID lookup is reported as a missing recurrence.
            try
            {
                long id;
                // Both lookups share this try. The original exception is discarded and replaced by
                // the "does not exist" message.
                id = Portal.GetItemIDbyGUID(GetConfigValue("RecurrenceItemGUID"));
                long boid;
                boid = Portal.GetItemBOID(id);

                recurrenceUniqueId = new ItemUniqueId(id, boid);
            }
            catch
            {
                throw new ArgumentException("Recurrence [" + GetConfigValue("RecurrenceItemGUID") + "] does not exist");
            }

            // Each step uses its own object and script. If an earlier step throws, the later ones
            // do not run, but the work already done stays.
            try
            {
                // Example: mode Create|Update on an appointment series runs the creator and then
                // AppointmentOccurrenceUpdater, and skips the remover.
                if (mode.HasFlag(OccurrenceJobMode.Create))
                {
                    OccurrenceCreator occurrenceCreator = new OccurrenceCreator(Portal);
                    occurrenceCreator.ProcessRecurrence(recurrenceUniqueId);
                }

                if (mode.HasFlag(OccurrenceJobMode.Delete))
                {
                    OccurrenceRemover occurrenceRemover = new OccurrenceRemover(Portal);
                    occurrenceRemover.ProcessRecurrence(recurrenceUniqueId);
                }

                if (mode.HasFlag(OccurrenceJobMode.Update))
                {
                    // Task and appointment series use different updaters; any other BOID is
                    // rejected.
                    if (Constants.Activities.Objects.TaskRecurrence.Equals(recurrenceUniqueId.Boid))
                    {
                        TaskOccurrenceUpdater taskOccurrenceUpdater = new TaskOccurrenceUpdater(Portal);
                        taskOccurrenceUpdater.ProcessRecurrence(recurrenceUniqueId);
                    }
                    else if (Constants.Activities.Objects.AppointmentRecurrence.Equals(recurrenceUniqueId.Boid))
                    {
                        ts.Information($"Job mode [{OccurrenceJobMode.Update}] called for for recurrence appointment");
                        AppointmentOccurrenceUpdater appointmentOccurrenceUpdater = new AppointmentOccurrenceUpdater(Portal);
                        appointmentOccurrenceUpdater.ProcessRecurrence(recurrenceUniqueId);
                    }
                    else
                    {
                        // This is caught by the handler below and reported like any other step
                        // failure. A create or delete already done in this run is kept.
                        throw new ArgumentException($"Unknown recurrence type {recurrenceUniqueId}");
                    }
                }

                UpdateJob($"Completed, mode: {mode}");
            }
            catch (Exception ex)
            {
                // recurrenceUniqueId is always assigned here, because a failed lookup has already
                // thrown before this try.
                ts.Error(ex, $"Failed to execute {nameof(CreateOccurrencesOnSaveJob)} for recurrence {recurrenceUniqueId}");
                // A failure while reporting is swallowed, so OnExecute does not throw from this
                // handler.
                try
                {
                    Results["Exception"] = ex.ToString();
                    Results["Exception.StackTrace"] = ex.StackTrace;
                    UpdateJob(ex.Message, JobNotificationIconID: JobNotificationIcon.ID.Error);
                }
                catch
                {
                }
            }
        }
    }
}
