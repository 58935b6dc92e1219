/*
 * Health check that schedules a DeleteArchivedEmails job when archived emails are waiting to be
 * deleted and no entry for that command already exists. Every path returns true, so this check
 * never reports a failure; its only effect is the job it schedules.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.JobEngine;
using static Nortavex.Business.Constants.Common.Dimensions;
using static Nortavex.Business.Constants.Jobs.Objects;
using System;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckNeedDeleteArchivedEmails : IPortalHealthMonitoringService
    {
        private static readonly System.Diagnostics.TraceSource trace = new System.Diagnostics.TraceSource("Portal.Service.JobEngine");
        private readonly Portal portal;

        public CheckNeedDeleteArchivedEmails(Portal portal)
        {
            this.portal = portal;
        }

        public bool Execute()
        {
            // With no archived emails to delete, there is nothing to schedule.
            if (!Convert.ToBoolean(portal.GetSQLValue($@"SELECT TOP (1) 1 FROM terpDeletedArchivedEmails")))
                return true;
            // Prevents a second job from being added while an entry for the delete command is
            // still present.
            if (Convert.ToBoolean(portal.GetSQLValue($@"
SELECT TOP (1) 1
FROM terpJobEngineEntries
WHERE JobEngineEntry_ProcessorCommand_ID = {DeleteArchivedEmailsJob.Id}")))
                return true;

            using (var dbs = portal.CreateTransactionalDBScript())
            {
                // A fresh GUID as the external key keeps each added job distinct, and the job is
                // scheduled for the current local time.
                JobEngine.AddJobForItemToDBScript(
                    new AddJobInfo(new System.Collections.Specialized.NameValueCollection())
                    {
                        Script = dbs,
                        Code = "DeleteArchivedEmails",
                        ExtKey = Guid.NewGuid().ToString(),
                        ScheduledDateTime = DateTime.Now
                    });
                dbs.Execute();
            }

            return true;
        }
    }
}
