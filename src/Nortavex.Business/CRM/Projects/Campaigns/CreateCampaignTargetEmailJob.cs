/*
 * Runs as a job-engine command that sends one campaign target email. OnExecute creates a
 * CampaignTargetEmailService for the job's Portal. It then tries the campaign message parameter
 * and, if that is absent, the subscription token parameter. A parameter that is present is
 * deserialized with Newtonsoft.Json and passed to the matching GenerateMessage overload. A job
 * with neither parameter fails with an argument error, which is logged and written to the job
 * results like any other failure.
 */
using System;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetEvents;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using static Nortavex.Business.Constants.Projects;
using static Nortavex.Business.Constants.VNextIntegration;
using Newtonsoft.Json;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CreateCampaignTargetEmailJob : JobCommandBase
    {
        CampaignTargetEmailService campaignTargetEmailService;

        public override void OnExecute()
        {
            base.OnExecute();

            // The service is built before either command is tried, since both Try methods use this
            // field.
            campaignTargetEmailService = new CampaignTargetEmailService(Portal);

            try
            {
                // If both parameters are set, only the campaign message is sent, because this
                // check returns first.
                if (TryExecuteMessageCommand())
                {
                    return;
                }

                if (TryExecuteSubscriptionTokenCommand())
                {
                    return;
                }

                throw new ArgumentException("No command parameter");
            }
            catch (BW2CancelledException)
            {
                // Cancellation is reported as an interrupted status rather than an error and is
                // not logged.
                Status = ResultCode.Interrupted;
            }
            catch (Exception ex)
            {
                Portal.Trace.Log(ex, "Failed to execute CreateCampaignTargetEmailJob");

                // Recording the failure is best effort: any error while writing the results or
                // updating the job is ignored, and the job ends after the log entry above.
                try
                {
                    Results["Exception"] = ex.ToString();
                    Results["Exception.StackTrace"] = ex.StackTrace;
                    UpdateJob(ex.Message, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                }
                catch
                {
                }
            }
        }

        private bool TryExecuteMessageCommand()
        {
            var serializedCommand = Params["QueueCampaignTargetMessageCommand"];

            // A missing or empty parameter means this command type was not queued, and OnExecute
            // goes on to the next one.
            if (string.IsNullOrEmpty(serializedCommand))
            {
                return false;
            }

            var command = JsonConvert.DeserializeObject<QueueCampaignTargetMessageCommand>(serializedCommand);
            campaignTargetEmailService.GenerateMessage(command);

            return true;
        }

        private bool TryExecuteSubscriptionTokenCommand()
        {
            var serializedCommand = Params["QueueSubscriptionTokenMessageCommand"];

            if (string.IsNullOrEmpty(serializedCommand))
            {
                return false;
            }

            var command = JsonConvert.DeserializeObject<QueueSubscriptionTokenMessageCommand>(serializedCommand);
            campaignTargetEmailService.GenerateMessage(command);

            return true;
        }
    }
}
