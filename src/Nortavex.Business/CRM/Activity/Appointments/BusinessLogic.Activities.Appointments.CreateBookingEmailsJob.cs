/*
 * Runs a queued job that turns one booking command, passed as a JSON string in the job parameters,
 * into booking notifications. OnExecute first resolves the notification service into a field. It
 * then tries the created, updated and cancellation parameters in that order. Each Try method
 * deserializes its own command type and hands it to the matching service handler, so the service
 * is called at most once per run. The outcome goes back through UpdateJob, and exception details
 * are stored in Results when the run fails.
 */
using OblaTec.BW2Global;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;

using Newtonsoft.Json;

using System;

using static Nortavex.Business.Constants.Activities;
using Nortavex.Business.CRM.Activity.Appointments.Booking;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class CreateBookingEmailsJob : JobCommandBase
    {
        /// <summary>
        /// Assigned at the start of each OnExecute; every Try method relies on it being set before
        /// it runs.
        /// </summary>
        IBookingNotificationService bookingNotificationService;
        public override void OnExecute()
        {
            base.OnExecute();

            bookingNotificationService = ContainerFactory.GetItem<IBookingNotificationService>(null);

            try
            {
                // The chain stops at the first Try method that finds a non-empty parameter. If
                // several are set, only one is handled, with created taking precedence over
                // updated and updated over cancellation.
                if (TryExecuteBookingCreatedCommand())
                {
                    UpdateJob("Booking create notification created", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                }
                else if (TryExecuteBookingUpdatedCommand())
                {
                    UpdateJob("Booking update notification created", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                }
                else if (TryExecuteBookingCancellationCommand())
                {
                    UpdateJob("Booking cancelled notification created", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                }
                else
                {
                    // Reached only when none of the three parameters has a value; the catch below
                    // turns it into an error status like any other failure.
                    throw new ArgumentException("No command parameter");
                }
            }
            catch (Exception ex)
            {
                this.Portal.Trace.Log(ex, "Failed to execute CreateBookingEmailsJob");
                // Recording the error is wrapped again so that a failure while writing Results or
                // updating the job does not escape OnExecute after the original exception has been
                // logged.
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

        private bool TryExecuteBookingCreatedCommand()
        {
            var queueBookingCreatedCommandAsString = Params["QueueBookingCreatedCommand"];
            // A null or empty value means this kind of command was not queued, and the caller
            // moves on to the next kind.
            if (string.IsNullOrEmpty(queueBookingCreatedCommandAsString))
            {
                return false;
            }
            // Exceptions from deserializing or from the handler go straight to OnExecute's catch,
            // so a return of true means the handler completed normally.
            var bookingParams = JsonConvert.DeserializeObject<QueueBookingCreatedCommand>(queueBookingCreatedCommandAsString);
            bookingNotificationService.HandleBookingCreated(bookingParams);
            return true;
        }

        private bool TryExecuteBookingUpdatedCommand()
        {
            var queueBookingUpdatedCommandAsString = Params["QueueBookingUpdatedCommand"];
            if (string.IsNullOrEmpty(queueBookingUpdatedCommandAsString))
            {
                return false;
            }
            var bookingParams = JsonConvert.DeserializeObject<QueueBookingUpdatedCommand>(queueBookingUpdatedCommandAsString);
            bookingNotificationService.HandleBookingUpdated(bookingParams);
            return true;
        }

        private bool TryExecuteBookingCancellationCommand()
        {
            var queueBookingCancellationCommandAsString = Params["QueueBookingCancellationCommand"];
            if (string.IsNullOrEmpty(queueBookingCancellationCommandAsString))
            {
                return false;
            }
            var bookingCancellationParams = JsonConvert.DeserializeObject<QueueBookingCancellationCommand>(queueBookingCancellationCommandAsString);
            bookingNotificationService.HandleBookingCancellation(bookingCancellationParams);
            return true;
        }
    }
}
