/*
 * Fills in a short preview of each activity's remarks for activities that have remarks but no
 * preview yet. OnExecute reads up to 100 such rows at a time and hands each one to
 * SetPreviewRemarks, which converts the remarks and writes the result back in its own transaction.
 * It then re-reads, stopping only when the query comes back empty, so it depends on every write
 * removing its row from the filter. Cancellation marks the job interrupted; any other exception is
 * logged and shown as an error on the job.
 */
using System;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;
using static Nortavex.Business.Constants.Activities;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;

namespace Nortavex.Business.Job.Activity
{
    public class ActivityPreviewRemarksJobCommand : JobCommandBase
    {
        private static readonly TraceSource trace = new TraceSource("Portal.Service.JobEngine");

        /// <summary>
        /// The preview length is capped at 500 whatever the registry says: a registry value of 2000
        /// gives 500, while 300 gives 300.
        /// </summary>
        private readonly int maxLength = new[] { 500, Registry.MaxLengthActivityPreviewRemarks.Value }.Min();
        private readonly IPreviewRemarksConverter previewRemarksConverter = ContainerFactory.GetItem<IPreviewRemarksConverter>();

        public override void OnExecute()
        {
            base.OnExecute();

            try
            {
                // The filter matches only rows still lacking a preview, so the same query serves
                // as both the next batch and the test for whether work remains.
                var notEmptySql = $@"
SELECT top 100
    [Activity_ID],
	[Activity_Remarks]
FROM [terpActivities]
WHERE 
    [Activity_Remarks] IS NOT NULL AND 
	[Activity_PreviewRemarks] IS NULL";

                var updated = 0;
                var rows = this.Portal.GetTableNoCacheUpdate(notEmptySql).GetTableRows();

                // Looping on a fresh query rather than on a row count picks up rows added while
                // the job runs and ends once no unconverted row is left.
                while (!rows.IsEmpty())
                {
                    foreach (ITableRow row in rows)
                    {
                        var itemId = Convert.ToInt64(row["Activity_ID"]);
                        var text = $"item with ID:{itemId} is processing";
                        this.UpdateJob(text, -1, -1, -1, -1, JobNotificationIcon.ID.OK);

                        this.SetPreviewRemarks(itemId, row["Activity_Remarks"].ToString());
                        // This counts rows handled, not rows changed, because the UPDATE below may
                        // match nothing.
                        updated++;
                    }

                    rows = this.Portal.GetTableNoCacheUpdate(notEmptySql).GetTableRows();
                }

                this.UpdateJob($"Extracted [{updated}] remarks into review remarks", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
            }
            catch (BW2CancelledException)
            {
                this.Portal.Trace.Log("Job has been cancelled", this);
                this.Status = ResultCode.Interrupted;
            }
            catch (Exception exception)
            {
                trace.Error1(exception, "Error on update activity preview remarks");
                var errorMessage = "Error on update activity preview remarks: \"" + exception.Message + "\"";
                this.UpdateJob(errorMessage, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
            }
        }

        /// <summary>
        /// Converts one activity's remarks with the shared converter and the capped length, then
        /// stores the result in a single committed transaction.
        /// </summary>
        private void SetPreviewRemarks(long id, string remarksValue)
        {
            var previewRemarks = this.previewRemarksConverter.Convert(remarksValue, this.maxLength);

            using (var dbs = this.Portal.CreateDBScript())
            {
                // Each call uses its own script and transaction, so rows written before a failure
                // stay committed.
                dbs.AddCommitAllTransactionsOnExecute();
                dbs.AddBeginTransaction();
                // The id is a long and is put into the text directly, while the preview goes in as
                // parameter @1. The IS NULL guard keeps a preview written in the meantime from
                // being overwritten.
                var sql = $@"
UPDATE [terpActivities]
SET [Activity_PreviewRemarks] = @1
WHERE 
    [Activity_ID] = {id} AND 
    [Activity_PreviewRemarks] IS NULL";

                dbs.AddSQL(sql, previewRemarks);

                dbs.Execute();
            }
        }
    }
}
