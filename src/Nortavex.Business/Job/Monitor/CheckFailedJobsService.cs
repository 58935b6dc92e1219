/*
 * Supplies the base health check with a query and notification wording for failed jobs. The query
 * returns each processor job with a failed engine entry once, skipping entries scheduled in the
 * future. The base service turns the returned ids into job names, and this class builds the
 * subject and text of the administrator notification from those names.
 */
using System.Collections.Generic;
using System.Linq;
using static Nortavex.Business.Constants.Jobs.Dimensions;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckFailedJobsService : CheckJobHealthAndNotifyBaseService
    {
        public CheckFailedJobsService(Portal portal) : base (portal) { }

        public override LocalizableMessage GetLocalizableNotifyText(List<string> jobNames)
        {
            var localizableMessage = new LocalizableMessage("FailedJobsNotificationText", "[[{jobsList}]] jobs have status failed. Total count: [{count}]");
            // At most MaxJobNamesInNotification (5) names are listed, but count is the full total.
            // For example, with seven failed jobs A to G the text lists "[A], [B], [C], [D], [E]"
            // and gives the count as 7.
            localizableMessage.SetString("jobsList", string.Join("], [", jobNames.Take(MaxJobNamesInNotification)));
            localizableMessage.SetInt32("count", jobNames.Count);
            return localizableMessage;
        }

        public override LocalizableMessage GetLocalizableSubject()
        {
            return new LocalizableMessage("FailedJobsSubject");
        }

        public override string GetValidateSql()
        {
            // DISTINCT reports a job once even when several of its entries failed. An entry with
            // no scheduled date always counts.
            return $@"
SELECT DISTINCT(JobEngineEntry_ProcessorJob_ID)
FROM terpJobEngineEntries
WHERE JobEngineEntry_ProcessorJob_ID IS NOT NULL AND JobEngineEntry_Status_Dimension_ID = {JobEntryStatusFailed.Id}
AND (JobEngineEntry_ScheduledDate IS NULL OR JobEngineEntry_ScheduledDate < GETDATE())";
        }
    }
}
