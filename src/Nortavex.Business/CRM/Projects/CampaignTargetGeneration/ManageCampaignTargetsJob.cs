/*
 * Executes one background job queued by CampaignTargetService, whose parameter key is a command
 * class name and whose value is that command as JSON. The command is deserialized and handed to
 * the matching creation, deletion or copying service, while status updates are done here item by
 * item. The services report their batch progress through UpdateJob, so the job's status text
 * follows their messages. A failure is logged, sent to the user as a notification and written into
 * the job results instead of being rethrown, and a cancellation only marks the job Interrupted.
 */
using System;
using System.Web;
using Newtonsoft.Json;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Business.CRM.Projects.Campaigns;
using static Nortavex.Business.Constants.Projects;


namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    /// <summary>
    /// Runs one queued command. Parameters are checked in the order create, update status, delete,
    /// copy, and the first one present is executed.
    /// </summary>
    public class ManageCampaignTargetsJob : JobCommandBase
    {
        /// <summary>
        /// Shared by the success and error notification helpers.
        /// </summary>
        private readonly INotificationService notificationService;

        public ManageCampaignTargetsJob()
        {
            // The job is built with no arguments, so the notification service is taken from the
            // container here.
            notificationService = ContainerFactory.GetItem<INotificationService>();
        }

        public override void OnExecute()
        {
            base.OnExecute();

            try
            {
                // Each Try method returns false when its parameter value is missing or empty, so
                // at most one command runs per job; AddCommand queues a single key per job.
                if (this.TryExecuteCreateCommand())
                {
                    return;
                }

                if (this.TryExecuteUpdateStatusCommand())
                {
                    return;
                }

                if (this.TryExecuteDeleteCommand())
                {
                    return;
                }

                if (this.TryExecuteCopyCommand())
                {
                    return;
                }

                // A job without any known command parameter ends up in the general error handling
                // below.
                throw new ArgumentException("No command parameter");
            }
            catch (BW2CancelledException)
            {
                // Cancellation is not treated as a failure: nothing is logged, no notification is
                // sent and no Results entries are written.
                this.Status = ResultCode.Interrupted;
            }
            catch (System.Exception ex)
            {
                Portal.Trace.Log(ex, "Failed to execute CreateCampaignTargetCollectiveJob");
                // The user notification is sent before the results are written, so the user is
                // told of the error even if updating the job fails afterwards.
                this.TryCreateUserErrorNotification(0, ex);

                // Failures while recording the error are swallowed, so reporting the error cannot
                // throw out of OnExecute.
                try
                {
                    // The full exception text and stack trace are kept in the job results, and
                    // UpdateJob then shows the message with the error icon.
                    Results["Exception"] = ex.ToString();
                    Results["Exception.StackTrace"] = ex.StackTrace;
                    UpdateJob(ex.Message, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                }
                catch
                {
                }
            }
        }

        private bool TryExecuteCreateCommand()
        {
            // The key is the command class name, matching command.GetType().Name used when the job
            // was queued, so both sides must use the same class.
            var paramValue = this.Params[nameof(QueueCreateCampaignTargetsCommand)];
            if (string.IsNullOrEmpty(paramValue))
            {
                return false;
            }

            var command = JsonConvert.DeserializeObject<QueueCreateCampaignTargetsCommand>(paramValue);

            this.CreateTargets(command);

            // Only the job for the last batch has this flag set, so one success notice is sent per
            // request.
            if (command.FinishNotificationEnabled)
            {
                this.TryCreateUserSuccessNotification(command.CampaignId);
            }

            return true;
        }

        private bool TryExecuteUpdateStatusCommand()
        {
            var paramValue = this.Params[nameof(QueueUpdateCampaignTargetStatusCommand)];
            if (string.IsNullOrEmpty(paramValue))
            {
                return false;
            }

            var command = JsonConvert.DeserializeObject<QueueUpdateCampaignTargetStatusCommand>(paramValue);

            // Each target is opened, changed and saved on its own. An exception stops the
            // remaining targets from being updated.
            foreach (var targetId in command.TargetIds)
            {
                // Targets saved before a failure are not rolled back here; the exception reaches
                // OnExecute, which reports it.
                var campaignTarget = this.Portal.OpenTypedItem<CampaignTarget>(
                    targetId, Objects.CampaignTarget.Id, BusinessItem.OpenStyle.OpenForWrite);

                try
                {
                    campaignTarget.TargetStatusId = command.StatusId;
                    campaignTarget.SaveAndClose();
                }
                finally
                {
                    // Releases the write-opened item when the assignment or the save throws.
                    BusinessItem.CloseItemIfOpen(campaignTarget);
                }
            }

            // Returns true even for an empty TargetIds array, which CreateOrUpdateTargets queues
            // when no existing target was found, so such a job succeeds without work.
            return true;
        }

        private bool TryExecuteDeleteCommand()
        {
            var paramValue = this.Params[nameof(QueueDeleteCampaignTargetsCommand)];
            if (string.IsNullOrEmpty(paramValue))
            {
                return false;
            }

            var command = JsonConvert.DeserializeObject<QueueDeleteCampaignTargetsCommand>(paramValue);

            this.DeleteTargets(command);

            return true;
        }

        private bool TryExecuteCopyCommand()
        {
            var paramValue = this.Params[nameof(QueueCopyCampaignTargetsCommand)];
            if (string.IsNullOrEmpty(paramValue))
            {
                return false;
            }

            var command = JsonConvert.DeserializeObject<QueueCopyCampaignTargetsCommand>(paramValue);

            this.CopyTargets(command);

            return true;
        }

        /// <summary>
        /// The recipient is the job's User_ID addressed as an Employee item, and the notification
        /// links to the campaign when one is given.
        /// </summary>
        private void TryCreateUserSuccessNotification(long campaignId)
        {
            // Subject and text are localization keys with English fallbacks; the braced
            // placeholders are filled by the Set calls below.
            var notificationSubject = new LocalizableMessage(
                "CampaignTargetProcessingJobCompletedNotificationSubject",
                "Campaign target processing has completed");

            var notificationMessage = new LocalizableMessage(
                "CampaignTargetProcessingJobCompletedNotificationText",
                "Target processing for campaign [{campaign}] has completed at [{date:yyyy-MM-dd HH:mm:ss}].");
            // The campaign is named by its cached medium text, and the time is the server's local
            // time from DateTime.Now.
            notificationMessage.SetString("campaign", Portal.Cache.GetItemTextMedium(campaignId));
            notificationMessage.SetDateTime("date", DateTime.Now);

            // The notification is linked to the campaign only when campaignId is not 0.
            this.notificationService.TryCreateNotification(
                new ItemUniqueId(this.User_ID, Nortavex.Business.Constants.Organization.Objects.Employee.Id),
                new NotificationParameters(
                    campaignId != 0
                        ? new ItemUniqueId(campaignId, Objects.Campaign.Id)
                        : ItemUniqueId.Empty,
                    notificationSubject,
                    notificationMessage));
        }

        /// <summary>
        /// Unlike the success notice, this one is never linked to a campaign item, as
        /// ItemUniqueId.Empty is always passed.
        /// </summary>
        private void TryCreateUserErrorNotification(long campaignId, System.Exception error)
        {
            var notificationSubject = new LocalizableMessage(
                "CampaignTargetProcessingJobCompletedNotificationSubject",
                "Campaign target processing has completed");

            var notificationMessage = new LocalizableMessage(
                "CampaignTargetProcessingJobFailedNotificationText",
                "Target processing for campaign [{campaign}] have been stopped at [{date:yyyy-MM-dd HH:mm:ss}] due to error: [{error}]");
            notificationMessage.SetString("campaign", Portal.Cache.GetItemTextMedium(campaignId));
            notificationMessage.SetDateTime("date", DateTime.Now);
            // A LocalizableException keeps its message localizable inside the notification; any
            // other exception contributes its plain Message text.
            if (error is LocalizableException localizableError)
            {
                notificationMessage.SetLocalizableMessage("error", localizableError.LocalizableMessage);
            }
            else
            {
                notificationMessage.SetString("error", error.Message);
            }

            this.notificationService.TryCreateNotification(
                new ItemUniqueId(this.User_ID, Nortavex.Business.Constants.Organization.Objects.Employee.Id),
                new NotificationParameters(
                    ItemUniqueId.Empty,
                    notificationSubject,
                    notificationMessage));
        }

        private int CreateTargets(QueueCreateCampaignTargetsCommand command)
        {
            // An unknown target type creates nothing and returns 0 without raising an error.
            switch (command.CampaignTargetType)
            {
                case CampaignTargetType.Account:
                    return CreateAccountTargets(command);
                case CampaignTargetType.AccountContact:
                    return CreateAccountContactTargets(command);
                // Employee and CampaignSubscriber targets can arrive here through
                // CampaignTargetService.CreateTargets, which passes any target type on, while
                // CreateOrUpdateTargets accepts only Account and AccountContact.
                case CampaignTargetType.Employee:
                    return this.CreateEmployeeTargets(command);
                case CampaignTargetType.CampaignSubscriber:
                    return this.CreateSubscriberTargets(command);
                default:
                    return 0;
            }
        }

        private int CreateAccountTargets(QueueCreateCampaignTargetsCommand command)
        {
            var campaignCreationService = new CampaignAccountTargetCreationService(Portal);

            // The service writes targets in transactional scripts of 10, skipping ones already in
            // the campaign, and after each batch its message replaces the job's status text; the
            // other UpdateJob arguments stay fixed across calls.
            return campaignCreationService.CreateTargets(command.CampaignId, command.StatusId, command.TargetItemIds, (status) => this.UpdateJob(status, -1, -1, -1, 50, JobNotificationIcon.ID.OK));
        }

        private int CreateAccountContactTargets(QueueCreateCampaignTargetsCommand command)
        {
            var campaignCreationService = new CampaignAccountContactTargetCreationService(Portal);

            // Contact-person targets follow the same path as account targets, differing only in
            // the service that loads data and fills properties.
            return campaignCreationService.CreateTargets(command.CampaignId, command.StatusId, command.TargetItemIds, (status) => this.UpdateJob(status, -1, -1, -1, 50, JobNotificationIcon.ID.OK));
        }

        private int CreateEmployeeTargets(QueueCreateCampaignTargetsCommand command)
        {
            var campaignCreationService = new CampaignEmployeeTargetCreationService(Portal);

            // Employee targets use their own creation service with the same batching and progress
            // reporting.
            return campaignCreationService.CreateTargets(command.CampaignId, command.StatusId, command.TargetItemIds, (status) => this.UpdateJob(status, -1, -1, -1, 50, JobNotificationIcon.ID.OK));
        }

        private int CreateSubscriberTargets(QueueCreateCampaignTargetsCommand command)
        {
            var campaignCreationService = new CampaignSubscriberTargetCreationService(Portal);

            // Subscriber targets use their own creation service with the same batching and
            // progress reporting.
            return campaignCreationService.CreateTargets(command.CampaignId, command.StatusId, command.TargetItemIds, (status) => this.UpdateJob(status, -1, -1, -1, 50, JobNotificationIcon.ID.OK));
        }

        private int DeleteTargets(QueueDeleteCampaignTargetsCommand command)
        {
            var campaignRemovalService = new CampaignTargetDeletionService(Portal);

            // Deletion runs one item at a time and updates the job status after every 10 deletions
            // and once more at the end.
            return campaignRemovalService.DeleteTargets(command.TargetIds, (status) => this.UpdateJob(status, -1, -1, -1, 50, JobNotificationIcon.ID.OK));
        }

        private int CopyTargets(QueueCopyCampaignTargetsCommand command)
        {
            var campaignRemovalService = new CampaignTargetCopyingService(Portal);

            // Copying receives the destination campaign and the target IDs from the command, with
            // progress reported through the same UpdateJob callback.
            return campaignRemovalService.CopyTargets(command.CampaignId, command.TargetIds, (status) => this.UpdateJob(status, -1, -1, -1, 50, JobNotificationIcon.ID.OK));
        }
    }
}
