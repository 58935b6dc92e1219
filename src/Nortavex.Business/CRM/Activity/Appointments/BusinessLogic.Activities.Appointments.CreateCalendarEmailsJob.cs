/*
 * Runs a queued job that turns one calendar command, passed as JSON in the job parameters, into
 * calendar emails: organizer invitations, organizer cancellations or an attendee reply. OnExecute
 * resolves the calendar email service into a field first. It then tries the request, cancellation
 * and response parameters in that order, and each Try method deserializes its own command type and
 * passes it to one service method. Only the first parameter with a value is processed. The result
 * is reported through UpdateJob, with exception details kept in Results on failure.
 */
using OblaTec.BW2Global;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;

using Newtonsoft.Json;

using System;

using static Nortavex.Business.Constants.Activities;
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class CreateCalendarEmailsJob : JobCommandBase
    {
        /// <summary>
        /// Resolved again on every OnExecute and must be set before any Try method runs, since each
        /// one calls into it without a check.
        /// </summary>
        ICalendarEmailService calendarEmailService;
        public override void OnExecute()
        {
            base.OnExecute();

            calendarEmailService = ContainerFactory.GetItem<ICalendarEmailService>(null);

            try
            {
                // Order matters: when several parameters are filled, the meeting request wins over
                // the cancellation, and both win over the attendee reply.
                if (TryExecuteAppointmentOrganizerRequestCommand())
                {
                    UpdateJob("Appointment organizer request created", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                }
                else if (TryExecuteAppointmentOrganizerCancellationCommand())
                {
                    UpdateJob("Appointment organizer cancellation created", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                }
                else if (TryExecuteAttendeeReplyCommand())
                {
                    UpdateJob("Attendee reply created", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                }
                else
                {
                    // Only reached when all three parameters are null or empty; the catch below
                    // reports it as an error.
                    throw new ArgumentException("No command parameter");
                }
            }
            catch (Exception ex)
            {
                this.Portal.Trace.Log(ex, "Failed to execute CreateCalendarEmailsJob");
                try
                {
                    // Results keeps the full exception text and the stack trace as separate
                    // entries, while the job status message shows only ex.Message.
                    Results["Exception"] = ex.ToString();
                    Results["Exception.StackTrace"] = ex.StackTrace;
                    UpdateJob(ex.Message, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                }
                catch
                {
                }
            }
        }

        private bool TryExecuteAppointmentOrganizerRequestCommand()
        {
            var queueMeetingRequestCommandAsString = Params["QueueMeetingRequestCommand"];
            // An absent command is signalled by a null or empty string rather than an exception,
            // which lets the caller fall through to the next check.
            if (string.IsNullOrEmpty(queueMeetingRequestCommandAsString))
            {
                return false;
            }
            // A malformed JSON payload throws here and ends the run through OnExecute's catch, so
            // the remaining commands are not tried.
            var meetingRequestCommand = JsonConvert.DeserializeObject<QueueMeetingRequestCommand>(queueMeetingRequestCommandAsString);
            calendarEmailService.GenerateInvitations(meetingRequestCommand);
            return true;
        }

        private bool TryExecuteAppointmentOrganizerCancellationCommand()
        {
            var queueMeetingCancellationCommandAsString = Params["QueueMeetingCancellationCommand"];
            if (string.IsNullOrEmpty(queueMeetingCancellationCommandAsString))
            {
                return false;
            }
            var cancellationCommand = JsonConvert.DeserializeObject<QueueMeetingCancellationCommand>(queueMeetingCancellationCommandAsString);
            calendarEmailService.GenerateCancellations(cancellationCommand);
            return true;
        }

        private bool TryExecuteAttendeeReplyCommand()
        {
            var queueMeetingResponseCommandAsString = Params["QueueMeetingResponseCommand"];
            if (string.IsNullOrEmpty(queueMeetingResponseCommandAsString))
            {
                return false;
            }
            var meetingResponseCommand = JsonConvert.DeserializeObject<QueueMeetingResponseCommand>(queueMeetingResponseCommandAsString);
            calendarEmailService.GenerateReply(meetingResponseCommand);
            return true;
        }
    }
}
