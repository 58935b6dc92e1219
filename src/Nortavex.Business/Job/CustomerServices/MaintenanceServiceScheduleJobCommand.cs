/*
 * Job that generates maintenance service occurrences, then checks for missing ones, reporting
 * progress to the job engine and notifying service administrators about failures. Initialize
 * resolves the scheduler and text service from the container and fixes a date window before
 * OnExecute runs. ScheduleAll and CheckMissingOccurrences share one cancellation source: their
 * progress callbacks cancel it when the service is stopping or the job engine reports
 * cancellation. Their error callbacks turn each failing entry into a notification. The job is
 * rescheduled by configuration unless it ended as interrupted.
 */
using System;
using System.Diagnostics;
using System.Threading;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.Business.Common;
using static Nortavex.Business.Constants.CustomerServices;
using Nortavex.Business.CustomerServices.Scheduling;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.CustomerServices
{
   public class MaintenanceServiceScheduleJobCommand : JobCommandBase
   {
      private static readonly TraceSource trace = new TraceSource("Business.CustomerService");
      private IMaintenanceServiceScheduler scheduler;
      private IBusinessItemTextService businessItemTextService;
      private DateTime startDate;
      private DateTime endDate;

      public override void Initialize()
      {
         base.Initialize();

         scheduler = ContainerFactory.GetItem<IMaintenanceServiceScheduler>();
         businessItemTextService = ContainerFactory.GetItem<IBusinessItemTextService>();
         startDate = this.Portal.ServerDate.Date;
         // The window ends at the server's date without time plus ScheduleServiceMaxDays days;
         // with 30 configured, that is today plus 30 days.
         endDate = startDate.AddDays(Registry.ScheduleServiceMaxDays.Value);
      }

      public override void OnExecute()
      {
         base.OnExecute();

         try
         {
            // One token source serves both passes, so a token cancelled during scheduling is
            // already cancelled when the missing-occurrence check starts.
            var cts = new CancellationTokenSource();
            scheduler.ScheduleAll(cts.Token, args =>
            {
               if (Service.Stopping)
               {
                  cts.Cancel();
               }

               try
               {
                  // The percent is truncated to an int, so 42.9 becomes 42. If UpdateJob raises
                  // BW2JobCancelledException, the token is cancelled and the exception is rethrown
                  // so the outer handler marks the job interrupted.
                  UpdateJob(args.Message, 0, 0, 0, (int)args.Percent, JobNotificationIcon.ID.OK);
               }
               catch (BW2JobCancelledException)
               {
                  cts.Cancel();
                  throw;
               }
            }, args =>
            {
               // Localizable exceptions keep their own message; any other exception is wrapped
               // with its plain text so the notification still carries the reason.
               LocalizableMessage errorText = (args.Exception as LocalizableException)?.LocalizableMessage ?? new LocalizableMessage(null, args.Exception.Message);

               TrySendErrorNotification(args.Data.MaintenanceObjectServiceId, businessItemTextService.GetText(args.Data.MaintenanceObjectId), businessItemTextService.GetText(args.Data.ServiceId), errorText);
            });

            // The returned error count is reported as one summary notification, and only when it
            // is above zero; the MaintenanceServiceScheduleGenerateMissing registry flag is passed
            // through to the scheduler.
            var missingOccurrencesErrorCount = scheduler.CheckMissingOccurrences(cts.Token, args =>
            {
               if (Service.Stopping)
               {
                  cts.Cancel();
               }

               try
               {
                  UpdateJob(args.Message, 0, 0, 0, (int)args.Percent, JobNotificationIcon.ID.OK);
               }
               catch (BW2JobCancelledException)
               {
                  cts.Cancel();
                  throw;
               }
            }, Registry.MaintenanceServiceScheduleGenerateMissing.Value, args =>
            {
               LocalizableMessage errorText = (args.Exception as LocalizableException)?.LocalizableMessage ?? new LocalizableMessage(null, args.Exception.Message);

               TrySendErrorNotification(args.Data.MaintenanceObjectServiceId, businessItemTextService.GetText(args.Data.MaintenanceObjectId), businessItemTextService.GetText(args.Data.ServiceId), errorText);
            });

            if (missingOccurrencesErrorCount > 0)
            {
               TrySendMissingOccurrencesErrorNotification(missingOccurrencesErrorCount);
            }
         }
         catch (BW2JobCancelledException)
         {
            // Interrupted status also suppresses rescheduling in the finally block.
            this.Status = ResultCode.Interrupted;
         }
         catch (Exception ex)
         {
            // Any other failure ends both passes: it is traced, shown as an error on the job and
            // sent to administrators without a related item, and the job is still rescheduled.
            trace.Error(ex, "Error on creating service occurrence(s) for maintenance object service(s)");
            this.UpdateJob("Error on creating service occurrence(s): " + ex.Message, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
            var errorText = (ex as LocalizableException)?.LocalizableMessage ?? new LocalizableMessage(text: "Unexpected error while generating maintenance object service appointments: " + ex.Message);
            TrySendErrorNotification(0, null, null, errorText);
         }
         finally
         {
            if (this.Status != ResultCode.Interrupted)
            {
               this.RescheduleByConfiguration();
            }
         }
      }

      /// <summary>
      /// Builds a subject naming the facility and service and sends it with the given text to
      /// service administrators. An ID of 0 skips the BOID lookup and yields the item key (0, 0),
      /// as used for job-wide errors.
      /// </summary>
      private void TrySendErrorNotification(long maintenanceObjectServiceId, string maintenanceObjectName, string maintenanceServiceName, LocalizableMessage text)
      {
         var subject = new LocalizableMessage("MaintenanceServiceScheduleJobCommand.ScheduleServiceItem.ErrorSubject", "Error occurred while generating service order for facility [{maintenanceObjectName}], service [{maintenanceServiceName}]");

         subject.SetString("maintenanceObjectName", maintenanceObjectName);
         subject.SetString("maintenanceServiceName", maintenanceServiceName);

         ContainerFactory.GetItem<IBusinessNotificationService>().TryCreateServiceAdministratorNotification(new OblaTec.BW2Browser.Tools.NotificationParameters(new Nortavex.ObjectModel.ItemUniqueId(maintenanceObjectServiceId, maintenanceObjectServiceId != 0 ? Portal.GetItemBOID(maintenanceObjectServiceId) : 0), subject, text));
      }

      private void TrySendMissingOccurrencesErrorNotification(int missingOccurrencesCount)
      {
         var message = new LocalizableMessage("MaintenanceServiceScheduleJobCommand.MissingOccurrences.ErrorMessage", "Validation for missing maintenance object service failed, missing [{missingOccurrencesCount}] occurrences");
         message.SetInt32("missingOccurrencesCount", missingOccurrencesCount);

         // The same message serves as subject and body, and the notification refers to no item.
         ContainerFactory.GetItem<IBusinessNotificationService>().TryCreateServiceAdministratorNotification(new OblaTec.BW2Browser.Tools.NotificationParameters(Nortavex.ObjectModel.ItemUniqueId.Empty, message, message));
      }
   }
}
