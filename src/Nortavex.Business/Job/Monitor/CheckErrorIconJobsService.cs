/*
 * Job health check that flags processor jobs whose job engine entries carry the system-failure or
 * error notification icon; it supplies the query and notification texts that the base class uses.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.JobEngine;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckErrorIconJobsService : CheckJobHealthAndNotifyBaseService
    {
        public CheckErrorIconJobsService(Portal portal) : base(portal) { }

        public override LocalizableMessage GetLocalizableNotifyText(List<string> jobNames)
        {
            var localizableMessage = new LocalizableMessage("JobsWithFailedIconText", "[[{jobsList}]] jobs have failed icons. Total count:[{count}]");
            // At most MaxJobNamesInNotification names are joined with "], [", so the template's
            // outer brackets make them read [a], [b], and so on, while count still reports the
            // full number.
            localizableMessage.SetString("jobsList", string.Join("], [", jobNames.Take(MaxJobNamesInNotification)));
            localizableMessage.SetInt32("count", jobNames.Count);
            return localizableMessage;
        }

        public override LocalizableMessage GetLocalizableSubject()
        {
            return new LocalizableMessage("JobsWithFailedIconSubject");
        }

        public override string GetValidateSql()
        {
            // DISTINCT lists each job once, even when it has several failing entries.
            return $@"
SELECT DISTINCT(JobEngineEntry_ProcessorJob_ID)
FROM terpJobEngineEntries
WHERE JobEngineEntry_ProcessorJob_ID IS NOT NULL AND (JobEngineEntry_Notification_Icon_Dimension_ID = {JobNotificationIcon.ID.SystemFailure}
OR JobEngineEntry_Notification_Icon_Dimension_ID = {JobNotificationIcon.ID.Error})";
        }
    }
}
