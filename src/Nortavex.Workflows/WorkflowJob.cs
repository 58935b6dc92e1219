/*
 * Runs as a recurring job that picks up workflow instances with due bookmarks. One SQL query
 * selects, for each eligible instance, its lowest-ID bookmark whose activation date has passed,
 * along with the instance columns and the bookmark name and value. Each row is handed to
 * WorkflowCreator, and the job then reports its outcome and reschedules itself unless it was
 * cancelled.
 */
namespace Nortavex.Workflows
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Database;
    using OblaTec.BW2Browser.Infos;
    using OblaTec.BW2Browser.JobEngine;
    using OblaTec.BW2Browser.Tools;
    using OblaTec.BW2Global;
    using System;
    using System.Diagnostics;
    using System.Text;

    internal class WorkflowJob : JobCommandBase
    {
        private static TraceSource ts = new TraceSource("Portal.Workflows");

        public override void OnExecute()
        {
            base.OnExecute();

            // The interval comes from the RunEvery setting, or one minute if it is not configured.
            // It is used for both the success and the failure reschedule.
            TimeSpan re = GetConfigValue("RunEvery", TimeSpan.FromMinutes(1));

            try
            {
                // This registry value is read as a number of seconds and sets how long an Active
                // instance must stay unchanged before it is picked up again.
                int secsTimeout = Convert.ToInt32(Portal.CurrentInstance.get_RegistryEntry("8a695d9b-35ec-4edd-97da-dd729adfa03d"));

                StringBuilder sb = new StringBuilder();
                sb.Append("WITH Bookmarks_CTE (WorkflowBookmark_ID) AS ");
                // The CTE keeps one bookmark per instance, the lowest ID among those already due,
                // so an instance with several due bookmarks is handled once per run.
                sb.Append(" (SELECT MIN([WorkflowBookmark_ID]) FROM [dbo].[tbw2WorkflowBookmarks] WHERE ");
                sb.Append(" ([tbw2WorkflowBookmarks].[WorkflowBookmark_ActivationDate] < GETDATE()) ");
                sb.Append(" GROUP BY [WorkflowBookmark_WorkflowInstance_ID]) ");
                sb.Append(" SELECT [tbw2WorkflowInstances].*, ");
                sb.Append(" [WorkflowBookmark_Name], ");
                sb.Append(" [WorkflowBookmark_Value] ");
                sb.Append(" FROM [dbo].[tbw2WorkflowBookmarks] ");
                sb.Append(" INNER JOIN [dbo].[tbw2WorkflowInstances] ON [tbw2WorkflowInstances].[WorkflowInstance_ID] = [tbw2WorkflowBookmarks].[WorkflowBookmark_WorkflowInstance_ID] ");
                sb.Append(" AND [tbw2WorkflowBookmarks].[WorkflowBookmark_ID] IN (SELECT WorkflowBookmark_ID FROM Bookmarks_CTE)");
                sb.Append(" INNER JOIN [dbo].[tbw2WorkflowDefinitionsVersions] ON [WorkflowInstance_WorkflowDefinitionVersion_ID] = [WorkflowDefinitionVersion_ID] ");
                sb.Append(" WHERE ");
                // Idle instances qualify at once; Active ones qualify only when their status date
                // is older than the timeout. With 300 seconds, an instance Active since 10:00
                // qualifies after 10:05.
                sb.Append(" ([WorkflowInstance_Status] = ");
                sb.Append(BW2GlobalModule.CDBStr(Convert.ToInt32(WorkflowConstants.WorkflowInstanceStatusEnum.Idle)));
                sb.Append(" OR ");
                sb.Append(" ([WorkflowInstance_Status] = ");
                sb.Append(BW2GlobalModule.CDBStr(Convert.ToInt32(WorkflowConstants.WorkflowInstanceStatusEnum.Active)));
                sb.Append(" AND DATEADD(second, ");
                sb.Append(secsTimeout.ToString());
                sb.Append(", [WorkflowInstance_StatusDate]) < GETDATE())) ");
                sb.Append(" AND [tbw2WorkflowBookmarks].[WorkflowBookmark_ID] IS NOT NULL ");
                // A MaxRestartsAfterError of -1 lifts the limit; otherwise an instance is skipped
                // once its RollBackCount reaches the maximum.
                sb.Append(" AND ([tbw2WorkflowDefinitionsVersions].[WorkflowDefinitionVersion_MaxRestartsAfterError] = -1 OR [tbw2WorkflowInstances].[WorkflowInstance_RollBackCount] < [tbw2WorkflowDefinitionsVersions].[WorkflowDefinitionVersion_MaxRestartsAfterError])");
                // The back-off grows with each rollback: DelayAfterError 5 with RollBackCount 2
                // waits 10 minutes after the status date, while a count of 0 adds no delay.
                sb.Append(" AND (DATEADD(minute, [tbw2WorkflowDefinitionsVersions].[WorkflowDefinitionVersion_DelayAfterError] * [tbw2WorkflowInstances].[WorkflowInstance_RollBackCount], [tbw2WorkflowInstances].[WorkflowInstance_StatusDate]) <= GETDATE())");

                string sqOn = sb.ToString();
                Table tCandidates = Portal.CurrentInstance.GetTable(sqOn);

                for (int i = 0; i < tCandidates.RowCount; i++)
                {
                    WorkflowCreator.CurrentInstance.LoadWorkflowInstanceBookmark(tCandidates, i, false);
                }

                string msg = tCandidates.RowCount > 0 ? "Processing instances" : "Nothing to process";
                UpdateJob(msg, 0, 0, 0, 0, JobNotificationIcon.ID.OK);
                RescheduleFromNow = re;
            }
            catch (BW2CancelledException)
            {
                // A cancelled run ends as Interrupted without setting RescheduleFromNow.
                Status = ResultCode.Interrupted;
            }
            catch (Exception ex)
            {
                // Any other failure is traced with its message at error level and its stack trace
                // at verbose level, and the job is still rescheduled.
                ts.TraceEvent(TraceEventType.Error, 1100, "Workflow processing job failed: {0}", ex.Message);
                ts.TraceEvent(TraceEventType.Verbose, 1, ex.StackTrace);
                UpdateJob("Workflow execution failed", 0, 0, 0, 0, JobNotificationIcon.ID.Warning);
                Status = ResultCode.Failed;
                RescheduleFromNow = re;
            }
        }
    }
}
