/*
 * Scheduled job that expires campaign target subscriptions and cancellations left pending too
 * long. Process selects targets still pending more than the registry's timeout days after their
 * start or end date, opens each one, calls ExpirePendingConfirmation and saves it. The job
 * reschedules itself only after Process succeeds, so a cancelled or failed run is not rescheduled
 * here.
 */
using System;
using System.Diagnostics;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Projects;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
	public class PendingCampaignSubscriptionsCheckupJob : JobCommandBase
	{
		public override void OnExecute()
		{
			base.OnExecute();

			UpdateJob("Checking pending campaign subscription and cancellation actions...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);

			try
			{
				Process();
				Reschedule();
			}
			catch (BW2CancelledException)
			{
				Portal.Trace.Log("Job has been cancelled.", this);
				Status = ResultCode.Interrupted;
			}
			catch (Exception ex)
			{
				ts.Error1(ex, "Error checking pending campaign subscriptions.");

				string message = $"Error checking pending campaign subscriptions: \"{ex.Message}\"";
				UpdateJob(message, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
			}
		}

		void Reschedule()
		{
			RescheduleByConfiguration();
			// Rescheduling from configuration is tried first, with one day from now as the
			// fallback.
			if (!IsRescheduled)
			{
				// default, one per day
				RescheduleFromNow = TimeSpan.FromDays(1);
			}
		}

		void Process()
		{
			var timeoutDays = Constants.Projects.Registry.PendingCampaignSubscriptionsTimeoutDays.Value;

			var command = $@"SELECT CampaignTarget_ID 
FROM terpCampaignTargets
WHERE
(CampaignTarget_SubscriptionStatus = {(byte)CampaignTargetSubscriptionStatus.SubscriptionPending} AND DATEADD(day, {timeoutDays}, CampaignTarget_DateStart) < GETDATE())
OR 
(CampaignTarget_SubscriptionStatus = {(byte)CampaignTargetSubscriptionStatus.CancellationPending} AND DATEADD(day, {timeoutDays}, CampaignTarget_DateEnd) < GETDATE())";

			var targetIds = Portal.GetTable(command).GetTableRows().Select(r => r.AsInt64("CampaignTarget_ID")).ToList();

			// With nothing expired, the job returns without the final 100 percent update.
			if (!targetIds.Any())
			{
				return;
			}

			int total = targetIds.Count;
			int i = 0;

			ts.Information0($"Found {total} campaign target(s) with an expired pending status. Pending status expires after {timeoutDays} days.");

			foreach (var targetId in targetIds)
			{
				// Each target is opened, saved and closed on its own, so an exception stops the
				// loop with the earlier targets already saved.
				var target = Portal.OpenTypedItem<Campaigns.CampaignTarget>(targetId, Constants.Projects.Objects.CampaignTarget.Id, BusinessItem.OpenStyle.Normal);

				try
				{
					target.ExpirePendingConfirmation();
					target.SaveAndClose();
				}
				finally
				{
					BusinessItem.CloseItemIfOpen(target);
				}

				i++;

				// Progress is reported every tenth target, with the percent running from 20 toward
				// 60. For example, 10 of 50 done gives 20 + 400/50 = 28.
				if (i % 10 == 0)
				{
					UpdateJob($"Found {total} outdated pending campaign subscriptions. Cleaning them...", i, -1, -1, 20 + (i * 40 / total), JobNotificationIcon.ID.OK);
				}
			}

			UpdateJob($"Outdated pending campaign subscriptions and cancellations cleaned up finished.", total, -1, -1, 100, JobNotificationIcon.ID.OK);
		}

		static readonly TraceSource ts = new TraceSource("LegacyTraceSource");
	}
}
