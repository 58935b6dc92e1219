/*
 * Builds and sends calendar emails (meeting requests, cancellations and replies) for attendees of
 * single appointments and recurring appointments, and creates a user notification when some of
 * them could not be sent. The public Generate methods work out the master item and the attendee
 * ids, then build one CalendarEmail per attendee. Each email is built in layers:
 * CreateCalendarMail fills the shared iCalendar fields, an organizer or attendee layer sets sender
 * and assignee, and a request, cancel or reply builder adds UID, recipient and subject and body
 * text from the message content service. Each attendee is handled inside its own try, so one
 * failure is collected and logged without stopping the others. The failures are then passed to
 * TrySendUserNotification. Request emails are queued together with an invitation status update on
 * one transactional script per attendee; cancellations and replies are sent directly with
 * SendEmailAtTime.
 */
namespace Nortavex.Business.CRM.Activity
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Database;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Business.Common;
    using Nortavex.Business.CRM.Activity.Appointments;
    using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;
    using Nortavex.Business.CRM.Activity.Appointments.MeetingMessages;
    using Nortavex.Business.Recurrence;
    using Nortavex.Controls;
    using Nortavex.Diagnostics.Extensions;
    using Nortavex.ObjectModel;
    using Nortavex.Utils;
    using BW2GlobalModule = OblaTec.BW2Global.BW2GlobalModule;
    using Constants = Nortavex.Business.Constants;

    /// <summary>
    /// Holds no state besides the portal and three services fixed at construction, so one instance
    /// can serve several commands in sequence.
    /// </summary>
    public class CalendarEmailService : ICalendarEmailService
    {
        /// <summary>
        /// Every item open, item create and SQL lookup goes through this portal.
        /// </summary>
        private readonly OblaTec.BW2Browser.Portal portal;

        private readonly IMeetingMessageContentService meetingMessageContentService;

        private readonly IAppointmentAttendeeiCalUidResolver appointmentAttendeeiCalUidResolver;

        private readonly ITimeService timeService;

        /// <summary>
        /// Resolves the content, UID and time services once here; the notification and language
        /// services are resolved from the container on each use instead.
        /// </summary>
        public CalendarEmailService(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
            this.meetingMessageContentService = ContainerFactory.GetItem<IMeetingMessageContentService>();
            this.appointmentAttendeeiCalUidResolver = ContainerFactory.GetItem<IAppointmentAttendeeiCalUidResolver>();
            this.timeService = ContainerFactory.GetItem<ITimeService>();
        }

        /// <summary>
        /// Returns without opening anything when the command has no attendees, so GetMasterUniqueId
        /// is never called with an empty list.
        /// </summary>
        public void GenerateInvitations(QueueMeetingRequestCommand command)
        {
            if (!command.Attendees.Any())
            {
                return;
            }

            // All attendees must share one master: Distinct().Single() in GetMasterUniqueId throws
            // when two different masters appear, and the master's Boid then chooses the
            // single-appointment or recurrence path.
            var masterUniqueId = GetMasterUniqueId(command.Attendees);
            if (masterUniqueId.Boid == Constants.Activities.Objects.Appointment.Id)
            {
                GenerateAppointmentInvitations(command, masterUniqueId.Id);
            }
            else if (masterUniqueId.Boid == Constants.Activities.Objects.AppointmentRecurrence.Id)
            {
                GenerateRecurrenceInvitations(command, masterUniqueId.Id);
            }
            else
            {
                throw new ArgumentException(string.Format("Unsupported master type {0}", masterUniqueId));
            }
        }

        /// <summary>
        /// Opens the master appointment read-only for its attendee list, remarks, priority and
        /// assignee, and always closes it in the finally block.
        /// </summary>
        private void GenerateAppointmentInvitations(QueueMeetingRequestCommand command, long masterAppointmentId)
        {
            var masterAppointment = this.portal.OpenTypedItem<Appointment>(
                masterAppointmentId,
                Constants.Activities.Objects.Appointment.Id,
                BusinessItem.OpenStyle.OpenReadOnly);

            try
            {
                var allAttendees = masterAppointment.LoadAllAttendees();
                // Only attendees that are both on the master and in the command are mailed;
                // Intersect also drops duplicates and keeps the order of allAttendees, so a
                // command attendee unknown to the master gets no email and is not counted as
                // failed.
                var intersection = allAttendees.Intersect(command.Attendees).ToList();
                var failedAttendees = new List<AppointmentAttendee>();
                foreach (var attendee in intersection)
                {
                    try
                    {
                        var email = CreateCalendarMailRequest(masterAppointment, command, attendee, allAttendees);
                        // A separate transactional script per attendee means one attendee's
                        // failure rolls back only that attendee's email and status, not those of
                        // the attendees already sent.
                        using (var dbs = portal.CreateTransactionalDBScript())
                        {
                            email.SendEmail(dbs);
                            // The status update is queued on the same script before Execute, so
                            // the email and the pending status are committed together.
                            UpdateAttendeeAppointmentInvitationStatus(dbs, attendee);
                            dbs.Execute();
                        }
                    }
                    catch (Exception ex)
                    {
                        failedAttendees.Add(attendee);
                        trace.Error1(ex, $"Failed to send invitation for attendee {attendee}");
                    }
                }

                // Passes the full command attendee list, so the success line of the notification
                // names every command attendee that is not in failedAttendees.
                TrySendUserNotification(masterAppointment, command.Attendees, failedAttendees, command.AppointmentData);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(masterAppointment);
            }
        }

        /// <summary>
        /// Mirrors GenerateAppointmentInvitations for a recurring master, using its attendee list
        /// and the recurrence-specific request builder and status update.
        /// </summary>
        private void GenerateRecurrenceInvitations(QueueMeetingRequestCommand command, long masterRecurrenceId)
        {
            var masterRecurrence = this.portal.OpenTypedItem<RecurrenceAppointment>(
                masterRecurrenceId,
                Constants.Activities.Objects.AppointmentRecurrence.Id,
                BusinessItem.OpenStyle.OpenReadOnly);

            try
            {
                var allAttendees = masterRecurrence.LoadAttendees();
                var intersection = allAttendees.Intersect(command.Attendees).ToList();
                var failedAttendees = new List<AppointmentAttendee>();
                foreach (var attendee in intersection)
                {
                    try
                    {
                        var email = CreateCalendarMailRequest(masterRecurrence, command, attendee, allAttendees);
                        using (var dbs = portal.CreateTransactionalDBScript())
                        {
                            email.SendEmail(dbs);
                            UpdateAttendeeRecurrenceInvitationStatus(dbs, attendee);
                            dbs.Execute();
                        }
                    }
                    catch (Exception ex)
                    {
                        failedAttendees.Add(attendee);
                        trace.Error1(ex, $"Failed to send invitation for attendee {attendee}");
                    }
                }

                TrySendUserNotification(
                    masterRecurrence.UniqueId,
                    masterRecurrence.AssigneeUniqueId,
                    masterRecurrence.Subject,
                    masterRecurrence.StartDate.Add(masterRecurrence.StartTime),
                    command.Attendees,
                    failedAttendees,
                    command.AppointmentData);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(masterRecurrence);
            }
        }

        /// <summary>
        /// Attendees without their own item (empty UniqueId) have nothing to mark, so they are
        /// skipped; the email is still sent.
        /// </summary>
        private void UpdateAttendeeAppointmentInvitationStatus(DBScript dbs, AppointmentAttendee attendee)
        {
            if (attendee.UniqueId.IsEmpty)
            {
                return;
            }

            // Opened by numeric id only; the caller's Execute commits the write queued by
            // SaveAndCloseToDBScript.
            var attendeeAppointment = portal.OpenItem(
                attendee.UniqueId.Id,
                BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                // Marks the attendee's copy as pending, with the send time in local server time.
                attendeeAppointment.Properties["CalendarActivity_InvitationStatus_Dimension_ID"].ManagedValue
                    = Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id;
                attendeeAppointment.Properties["CalendarActivity_InvitationDateSent"].Value = DateTime.Now;
                attendeeAppointment.SaveAndCloseToDBScript(dbs);
            }
            catch (Exception ex)
            {
                trace.Error1(
                    ex,
                    $"Failed to update status for a sent calendar email for attendee appointment {attendee.UniqueId.Id}");
            }
            finally
            {
                // Closes the item when the save threw before it could close it.
                BusinessItem.CloseItemIfOpen(attendeeAppointment);
            }
        }

        /// <summary>
        /// Same contract as UpdateAttendeeAppointmentInvitationStatus, but the attendee's item may
        /// be of two kinds, so it is opened with its Boid as well.
        /// </summary>
        private void UpdateAttendeeRecurrenceInvitationStatus(DBScript dbs, AppointmentAttendee attendee)
        {
            if (attendee.UniqueId.IsEmpty)
            {
                return;
            }

            var attendeeRecurrence = portal.OpenItem(
                attendee.UniqueId.Id,
                attendee.UniqueId.Boid,
                BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                // When the attendee's item is itself a recurrence, the Recurrence_ columns are
                // used; any other kind is treated as a recurrence-attendee item with
                // RecurrenceAttendee_ columns.
                if (attendee.UniqueId.Boid == Constants.Activities.Objects.AppointmentRecurrence.Id)
                {
                    attendeeRecurrence.Properties["Recurrence_InvitationStatus_Dimension_ID"].ManagedValue
                        = Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id;
                    attendeeRecurrence.Properties["Recurrence_InvitationDateSent"].Value = DateTime.Now;
                }
                else
                {
                    attendeeRecurrence.Properties["RecurrenceAttendee_InvitationStatus_Dimension_ID"].ManagedValue
                        = Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id;
                    attendeeRecurrence.Properties["RecurrenceAttendee_InvitationDateSent"].Value = DateTime.Now;
                }

                attendeeRecurrence.SaveAndCloseToDBScript(dbs);
            }
            catch (Exception ex)
            {
                trace.Error1(
                    ex,
                    $"Failed to update status for a sent calendar email for attendee recurrence {attendee.UniqueId.Id}");
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(attendeeRecurrence);
            }
        }

        /// <summary>
        /// Unlike invitations, the master is not opened and no status is written; all content comes
        /// from the command's appointment data.
        /// </summary>
        public void GenerateCancellations(QueueMeetingCancellationCommand command)
        {
            if (!command.Attendees.Any())
            {
                return;
            }

            var masterUniqueId = GetMasterUniqueId(command.Attendees);
            // ResolveIds runs outside the try, so an attendee without a UniqueId throws
            // ArgumentException and aborts the whole batch before any email is sent.
            var attendees = command.Attendees.Select(ResolveIds).ToList();
            var failedAttendees = new List<AppointmentAttendee>();
            for (var index = 0; index < attendees.Count; index++)
            {
                var attendee = attendees[index];
                try
                {
                    // iCalUids is read by position, parallel to command.Attendees; a missing UID
                    // throws inside the try and that attendee is counted as failed.
                    var uid = command.iCalUids[index];
                    var email = CreateCalendarMailCancellation(
                        attendee, uid, command.AppointmentData, command.AllAttendees, command.RecurrencePattern);
                    // Sent directly at the current time, with no transactional script.
                    email.SendEmailAtTime(DateTime.Now);
                }
                catch (Exception ex)
                {
                    failedAttendees.Add(attendee);
                    trace.Error1(ex, $"Failed to send cancellation for attendee {attendee}");
                }
            }

            // The organizer is notified; the start date is converted through the time service
            // before it is formatted into the message.
            TrySendUserNotification(
                masterUniqueId,
                command.AppointmentData.Organizer.UniqueId,
                command.AppointmentData.Subject,
                this.timeService.ToLocalTime(command.AppointmentData.StartDate).DateTime,
                command.Attendees,
                failedAttendees,
                command.AppointmentData);
        }

        public void GenerateReply(QueueMeetingResponseCommand command)
        {
            var attendee = command.Attendee;
            // ResolveIds throws on an empty UniqueId, so an attendee without its own item is used
            // as given, master GUID included.
            if (!attendee.UniqueId.IsEmpty)
            {
                attendee = ResolveIds(attendee);
            }

            var failedAttendees = new List<AppointmentAttendee>();
            try
            {
                // Only the master's Boid decides the builder, so it does not matter whether the
                // master id was resolved.
                var email = attendee.MasterUniqueId.Boid == Constants.Activities.Objects.AppointmentRecurrence.Id
                    ? CreateRecurrenceCalendarMailReply(attendee, command)
                    : CreateCalendarMailReply(attendee, command);
                email.SendEmailAtTime(DateTime.Now);
            }
            catch (Exception ex)
            {
                failedAttendees.Add(attendee);
                trace.Error1(ex, $"Failed to send invitation for attendee {attendee}");
            }

            // Here the attendee's own appointment is the item the notification refers to, and the
            // attendee's related item is the one notified.
            TrySendUserNotification(
                attendee.UniqueId,
                attendee.RelatedItemUniqueId,
                command.AppointmentData.Subject,
                this.timeService.ToLocalTime(command.AppointmentData.StartDate).DateTime,
                new[] { attendee },
                failedAttendees,
                command.AppointmentData);
        }

        /// <summary>
        /// Convenience overload for a single appointment; its StartDate is passed on unchanged,
        /// without the time service conversion the other callers apply.
        /// </summary>
        private void TrySendUserNotification(
            Appointment appointment,
            IEnumerable<AppointmentAttendee> attendees,
            IEnumerable<AppointmentAttendee> failedAttendees,
            AttendeeEventAppointmentData appointmentData)
        {
            TrySendUserNotification(
                appointment.UniqueId,
                appointment.AssigneeUniqueId,
                appointment.Subject,
                appointment.StartDate,
                attendees,
                failedAttendees,
                appointmentData);
        }

        /// <summary>
        /// Only failures trigger a notification: with an empty failedAttendees the method returns
        /// at once, even when attendees were sent successfully.
        /// </summary>
        private void TrySendUserNotification(
            ItemUniqueId appointmentUniqueId,
            ItemUniqueId userToNotifyUniqueId,
            string appointmentSubject,
            DateTime appointmentStartDate,
            IEnumerable<AppointmentAttendee> attendees,
            IEnumerable<AppointmentAttendee> failedAttendees,
            AttendeeEventAppointmentData appointmentData)
        {
            if (!failedAttendees.Any())
            {
                return;
            }

            // Any exception while building or creating the notification is logged and swallowed,
            // so the notification can never fail the calendar email run.
            try
            {
                var title = new LocalizableMessage(
                    "CalendarEmail.Sending.Subject",
                    "Calendar emails for appointment [{appointmentSubject}]");
                title.SetString("appointmentSubject", appointmentSubject);
                var body = new LocalizableMessage(
                    "CalendarEmail.Sending.Text",
                    "Calendar email for appointment [{appointmentSubject}] on [{appointmentStartDate:g}]\r\nSuccessfully sent to: [{attendees}]\r\nCould not be sent to: [{failedAttendees}]");
                body.SetString("appointmentSubject", appointmentSubject);
                body.SetDateTime("appointmentStartDate", appointmentStartDate);
                // Successful recipients are the attendees not found in failedAttendees; for
                // example with attendees a, b, c and b failed, the text lists "a, c" as sent and
                // "b" as failed.
                body.SetString(
                    "attendees",
                    string.Join(", ", attendees.Where(attendee => !failedAttendees.Contains(attendee)).Select(attendee => attendee.Email)));
                body.SetString("failedAttendees", string.Join(", ", failedAttendees.Select(attendee => attendee.Email)));
                // Zero means no security dimension is attached; private appointments get
                // SecurityPrivate so the notification shares their visibility.
                var privateStatusUniqueId = 0L;
                if (!appointmentData.IsPublic)
                {
                    privateStatusUniqueId = Constants.Common.Dimensions.SecurityPrivate.Id;
                }

                var notificationService = ContainerFactory.GetItem<INotificationService>();
                notificationService.TryCreateNotification(userToNotifyUniqueId,
                    new NotificationParameters(appointmentUniqueId,
                        title,
                        body,
                        privateStatusUniqueId));
            }
            catch (Exception ex)
            {
                trace.Error1(ex, "Failed to create a notification");
            }
        }

        /// <summary>
        /// A reply travels from the attendee to the organizer; the UID and participation status
        /// come from the command, not from the stored item.
        /// </summary>
        private CalendarEmail CreateCalendarMailReply(AppointmentAttendee attendee, QueueMeetingResponseCommand command)
        {
            var email = this.CreateReplyMail(
                attendee,
                command.AppointmentData,
                command.ICalUid,
                command.ParticipationStatus);

            IReadOnlyList<AppointmentAttendee> attendees = Array.Empty<AppointmentAttendee>();
            if (!attendee.UniqueId.IsEmpty)
            {
                // load all attendees of an answered meeting to send them the data of other answers
                var appointment = this.portal.OpenTypedItem<Appointment>(
                    attendee.UniqueId.Id,
                    Constants.Activities.Objects.Appointment.Id,
                    BusinessItem.OpenStyle.OpenReadOnly);
                try
                {
                    attendees = appointment.LoadAllAttendees();
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(appointment);
                }
            }

            // Sender is the attendee's related item and recipient is the organizer, resolved from
            // the organizer's email address to an item for the language lookup.
            var languageNumber = this.GetLanguageNumber(attendee.RelatedItemUniqueId, command.AppointmentData.Organizer.Email);
            var source = this.GetMeetingResponseSource(
                command.AppointmentData, command.ParticipationStatus, command.CustomText, attendee, attendees, languageNumber);
            var content = this.meetingMessageContentService.GetResponseContent(source);
            email.Properties["Activity_Subject"].Value = content.Subject;
            email.Properties["Activity_Remarks"].Value = content.Body;
            return email;
        }

        /// <summary>
        /// Same as CreateCalendarMailReply, but reads the recurrence item, whose pattern is put
        /// into the content source; the pattern stays null when the attendee has no own item.
        /// </summary>
        private CalendarEmail CreateRecurrenceCalendarMailReply(
            AppointmentAttendee attendee, QueueMeetingResponseCommand command)
        {
            var email = this.CreateReplyMail(
                attendee,
                command.AppointmentData,
                command.ICalUid,
                command.ParticipationStatus);

            IReadOnlyList<AppointmentAttendee> attendees = Array.Empty<AppointmentAttendee>();
            Recurrence recurrencePattern = null;
            if (!attendee.UniqueId.IsEmpty)
            {
                // load all attendees of an answered meeting to send them the data of other answers
                var appointment = this.portal.OpenTypedItem<RecurrenceAppointment>(
                    attendee.UniqueId.Id,
                    Constants.Activities.Objects.AppointmentRecurrence.Id,
                    BusinessItem.OpenStyle.OpenReadOnly);
                try
                {
                    recurrencePattern = appointment.RecurrencePattern;
                    attendees = appointment.LoadAttendees();
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(appointment);
                }
            }

            var languageNumber = this.GetLanguageNumber(attendee.RelatedItemUniqueId, command.AppointmentData.Organizer.Email);
            var source = this.GetMeetingResponseSource(
                command.AppointmentData, command.ParticipationStatus, command.CustomText, attendee, attendees, languageNumber);
            source.RecurrencePattern = recurrencePattern;
            var content = this.meetingMessageContentService.GetResponseContent(source);
            email.Properties["Activity_Subject"].Value = content.Subject;
            email.Properties["Activity_Remarks"].Value = content.Body;
            return email;
        }

        /// <summary>
        /// Shared by both reply builders: an attendee-sent Reply with Confirmed status whose To is
        /// the organizer's email, or null when there is no organizer.
        /// </summary>
        private CalendarEmail CreateReplyMail(
            AppointmentAttendee attendee,
            AttendeeEventAppointmentData appointmentData,
            string iCalUid,
            CalendarInvitationParticipantStatus partStatus)
        {
            var email = CreateAttendeeCalendarMail(
                CalendarInvitationMethod.Reply,
                CalendarInvitationMeetingStatus.Confirmed,
                appointmentData,
                attendee);

            email.Properties["CalendarMail_PartStat"].Value = partStatus.ToStatusString();
            email.Properties["CalendarMail_UID"].Value = iCalUid;
            email.Properties["Activity_To"].Value = appointmentData.Organizer?.Email;
            return email;
        }

        /// <summary>
        /// Request for a single appointment or one occurrence of a series; the participant status
        /// is NeedsAction because the attendee has not answered yet.
        /// </summary>
        private CalendarEmail CreateCalendarMailRequest(
            Appointment masterAppointment,
            QueueMeetingRequestCommand command,
            AppointmentAttendee attendee,
            IReadOnlyList<AppointmentAttendee> allAttendees)
        {
            var email = this.CreateOrganizerCalendarMail(
                CalendarInvitationMethod.Request, CalendarInvitationMeetingStatus.Confirmed, command.AppointmentData);
            email.Properties["CalendarMail_PartStat"].Value =
                CalendarInvitationParticipantStatus.NeedsAction.ToStatusString();

            // An occurrence and a stand-alone appointment use different resolver methods for the
            // attendee's UID, and an occurrence also carries the master's OriginalStartDate as its
            // recurrence id.
            email.Properties["CalendarMail_UID"].Value = command.AppointmentData.IsOccurrence
                ? this.appointmentAttendeeiCalUidResolver.GetOccurrenceAttendeeICalUId(attendee)
                : this.appointmentAttendeeiCalUidResolver.GetSingleAppointmentAttendeeICalUId(attendee);
            if (command.AppointmentData.IsOccurrence)
            {
                email.Properties["CalendarMail_RecurrenceId"].Value = masterAppointment.OriginalStartDate;
            }

            email.Properties["Activity_Priority_Dimension_ID"].Value
                = masterAppointment.Properties["Activity_Priority_Dimension_ID"].ValueAsInt64;
            // Language prefers the invited attendee's related item and falls back to the master's
            // assignee, then to the portal language.
            var languageNumber = this.GetLanguageNumber(masterAppointment.AssigneeUniqueId, attendee.RelatedItemUniqueId);
            var content = this.meetingMessageContentService.GetRequestContent(
                this.GetMeetingRequestSource(command.AppointmentData,
                 CalendarInvitationMethod.Request,
                 command.IsUpdate,
                 masterAppointment.Properties["Activity_Remarks"].ValueAsString,
                 allAttendees,
                 languageNumber));
            email.Properties["Activity_Subject"].Value = content.Subject;
            email.Properties["Activity_Remarks"].Value = content.Body;
            email.Properties["Activity_To"].Value = attendee.Email;
            return email;
        }

        /// <summary>
        /// Recurring variant of the request builder: it uses the recurrence UID and the Recurrence_
        /// priority and remarks columns, and sets the pattern on both the content source and the
        /// email.
        /// </summary>
        private CalendarEmail CreateCalendarMailRequest(
            RecurrenceAppointment masterRecurrence,
            QueueMeetingRequestCommand command,
            AppointmentAttendee attendee,
            IReadOnlyList<AppointmentAttendee> allAttendees)
        {
            var email = this.CreateOrganizerCalendarMail(
                CalendarInvitationMethod.Request, CalendarInvitationMeetingStatus.Confirmed, command.AppointmentData);
            email.Properties["CalendarMail_PartStat"].Value =
                CalendarInvitationParticipantStatus.NeedsAction.ToStatusString();

            email.Properties["CalendarMail_UID"].Value =
                this.appointmentAttendeeiCalUidResolver.GetRecurrenceAttendeeICalUId(attendee);

            email.Properties["Activity_Priority_Dimension_ID"].Value =
                masterRecurrence.Properties["Recurrence_Priority_Dimension_ID"].ValueAsInt64;

            var languageNumber = this.GetLanguageNumber(masterRecurrence.AssigneeUniqueId, attendee.RelatedItemUniqueId);
            var source = this.GetMeetingRequestSource(
                command.AppointmentData,
                CalendarInvitationMethod.Request,
                command.IsUpdate,
                masterRecurrence.Properties["Recurrence_Remarks"].ValueAsString,
                allAttendees,
                languageNumber);
            source.RecurrencePattern = masterRecurrence.RecurrencePattern;
            var content = this.meetingMessageContentService.GetRequestContent(source);
            email.Properties["Activity_Subject"].Value = content.Subject;
            email.Properties["Activity_Remarks"].Value = content.Body;
            email.Properties["Activity_To"].Value = attendee.Email;
            email.RecurrencePattern = masterRecurrence.RecurrencePattern;
            return email;
        }

        /// <summary>
        /// Cancel emails carry the Cancelled status and the UID the caller took from the command,
        /// so they target the UID that was used earlier.
        /// </summary>
        private CalendarEmail CreateCalendarMailCancellation(
            AppointmentAttendee attendee,
            string iCalUid,
            AttendeeEventAppointmentData appointmentData,
            IReadOnlyList<AppointmentAttendee> allAttendees,
            Recurrence recurrencePattern)
        {
            var email = this.CreateOrganizerCalendarMail(
                CalendarInvitationMethod.Cancel, CalendarInvitationMeetingStatus.Cancelled, appointmentData);
            email.Properties["CalendarMail_UID"].Value = iCalUid;
            if (appointmentData.IsOccurrence)
            {
                // For an occurrence, the original start date is converted to local time to build
                // the recurrence id of the cancelled instance.
                email.Properties["CalendarMail_RecurrenceId"].Value = this.timeService.ToLocalTime(appointmentData.OriginalStartDate).DateTime;
            }

            email.Properties["Activity_To"].Value = attendee.Email;

            // Remarks and priority are read straight from the attendee's activity row by numeric
            // id, which is why GenerateCancellations resolves ids first.
            var query = $@"SELECT Activity_Priority_Dimension_ID, Activity_Remarks
FROM terpActivities
WHERE Activity_ID = {attendee.UniqueId.Id}";
            var table = this.portal.GetTableNoCacheUpdate(query);
            var remarks = string.Empty;
            // When no row exists, the remarks stay empty and the email keeps its default priority.
            if (table.RowCount > 0)
            {
                remarks = table.GetValueAsString(0, "Activity_Remarks");
                email.Properties["Activity_Priority_Dimension_ID"].Value = table.GetValueAsInt64(0, "Activity_Priority_Dimension_ID");
            }

            var languageNumber = this.GetLanguageNumber(appointmentData.Organizer.UniqueId, attendee.RelatedItemUniqueId);
            var source =
                this.GetMeetingRequestSource(
                    appointmentData, CalendarInvitationMethod.Cancel, false, remarks, allAttendees, languageNumber);
            source.RecurrencePattern = recurrencePattern;
            var content = this.meetingMessageContentService.GetRequestContent(source);
            email.Properties["Activity_Subject"].Value = content.Subject;
            email.Properties["Activity_Remarks"].Value = content.Body;
            if (recurrencePattern != null)
            {
                email.RecurrencePattern = recurrencePattern;
            }

            return email;
        }

        /// <summary>
        /// Sets the organizer as both the assignee and the From address; a non-public appointment
        /// makes the email confidential.
        /// </summary>
        private CalendarEmail CreateOrganizerCalendarMail(
            CalendarInvitationMethod method,
            CalendarInvitationMeetingStatus status,
            AttendeeEventAppointmentData appointmentData)
        {
            var email = this.CreateCalendarMail(method, status, appointmentData);
            email.Properties["Activity_AssignedTo_Personnel_ID"].Value = appointmentData.Organizer.UniqueId.Id;
            email.Properties["Activity_From"].Value = appointmentData.Organizer.Email;
            if (!appointmentData.IsPublic)
            {
                // set private status for an organizer event
                email.SendEmailAsConfidential = true;
            }

            return email;
        }

        /// <summary>
        /// Mirrors CreateOrganizerCalendarMail with the attendee as sender and the attendee's
        /// related item as assignee.
        /// </summary>
        private CalendarEmail CreateAttendeeCalendarMail(
            CalendarInvitationMethod method,
            CalendarInvitationMeetingStatus status,
            AttendeeEventAppointmentData appointmentData,
            AppointmentAttendee attendee)
        {
            var email = this.CreateCalendarMail(method, status, appointmentData);
            email.Properties["Activity_AssignedTo_Personnel_ID"].Value = attendee.RelatedItemUniqueId.Id;
            email.Properties["Activity_From"].Value = attendee.Email;
            if (!appointmentData.IsPublic)
            {
                // set private status for an attendee event
                email.SendEmailAsConfidential = true;
            }

            return email;
        }

        /// <summary>
        /// Base builder used by every email kind: it creates a CalendarEmail item and fills the
        /// iCalendar header fields shared by requests, cancels and replies.
        /// </summary>
        private CalendarEmail CreateCalendarMail(
            CalendarInvitationMethod method,
            CalendarInvitationMeetingStatus status,
            AttendeeEventAppointmentData appointmentData)
        {
            var email = (CalendarEmail)this.portal.CreateItem(
                Constants.Activities.Objects.CalendarEmail.Guid);
            email.Properties["CalendarMail_Method"].Value = method.ToMethodString();
            // The role is always RequiredParticipant, whatever the attendee's role.
            email.Properties["CalendarMail_Role"].Value = CalendarInvitationParticipantRole.RequiredParticipant.ToRoleString();
            // The status is written as the enum member's name.
            email.Properties["CalendarMail_Status"].Value = status.ToString();
            // Falls back to "Unknown" when there is no organizer or its name is null or empty.
            email.Properties["CalendarMail_Organizer"].Value = appointmentData.Organizer?.Name != null && appointmentData.Organizer.Name != string.Empty ? appointmentData.Organizer.Name : "Unknown";
            email.Properties["CalendarMail_Location"].Value = appointmentData.Location;
            // The summary is limited with TruncateTo(200), while the message body built elsewhere
            // uses the full subject.
            email.Properties["CalendarMail_Summary"].Value = appointmentData.Subject.TruncateTo(200);
            // Start and end are stored as local clock times from the time service, while the
            // content sources get the raw dates.
            email.Properties["CalendarMail_DtStart"].Value = this.timeService.ToLocalTime(appointmentData.StartDate).DateTime;
            email.Properties["CalendarMail_DtEnd"].Value = this.timeService.ToLocalTime(appointmentData.EndDate).DateTime;
            return email;
        }

        /// <summary>
        /// Returns the one master shared by all attendees, with a numeric id, or throws when the
        /// master is empty or more than one master is found.
        /// </summary>
        private ItemUniqueId GetMasterUniqueId(IEnumerable<AppointmentAttendee> attendees)
        {
            var masterUniqueId = attendees.Select(attendee => attendee.MasterUniqueId).Distinct().Single();
            if (masterUniqueId.IsEmpty)
            {
                throw new ArgumentException("No master id");
            }

            // A master known only by GUID (Id 0) is looked up by GUID; for example Id 0 with GUID
            // G becomes ItemUniqueId(GetItemIDbyGUID(G), Boid, G).
            if (masterUniqueId.Id != 0)
            {
                return masterUniqueId;
            }

            return new ItemUniqueId(this.portal.GetItemIDbyGUID(masterUniqueId.Guid), masterUniqueId.Boid, masterUniqueId.Guid);
        }

        /// <summary>
        /// Returns a new attendee whose own and master ids carry numeric ids, looking them up by
        /// GUID when Id is 0; related item, email and invitation status are copied unchanged.
        /// </summary>
        private AppointmentAttendee ResolveIds(AppointmentAttendee attendee)
        {
            if (attendee.UniqueId.IsEmpty)
            {
                throw new ArgumentException("Appointment attendee should have unique id");
            }

            var masterUniqueId = attendee.MasterUniqueId;
            // An empty master stays empty instead of being looked up.
            if (!attendee.MasterUniqueId.IsEmpty)
            {
                masterUniqueId = attendee.MasterUniqueId.Id != 0
                    ? attendee.MasterUniqueId
                    : new ItemUniqueId(this.portal.GetItemIDbyGUID(attendee.MasterUniqueId.Guid), attendee.MasterUniqueId.Boid, attendee.MasterUniqueId.Guid);
            }

            var uniqueId = attendee.UniqueId.Id != 0
                ? attendee.UniqueId
                : new ItemUniqueId(this.portal.GetItemIDbyGUID(attendee.UniqueId.Guid), attendee.UniqueId.Boid, attendee.UniqueId.Guid);

            return new AppointmentAttendee(
                uniqueId, masterUniqueId, attendee.RelatedItemUniqueId, attendee.Email, attendee.InvitationStatusId);
        }

        /// <summary>
        /// Builds the input for request and cancel content; the remarks are converted from RTF to
        /// plain text here.
        /// </summary>
        private MeetingRequestSource GetMeetingRequestSource(
            AttendeeEventAppointmentData appointmentData,
            CalendarInvitationMethod method,
            bool isUpdate,
            string remarks,
            IEnumerable<AppointmentAttendee> attendees,
            int languageNumber)
        {
            return new MeetingRequestSource
            {
                CalendarInvitationMethod = method,
                IsUpdate = isUpdate,
                LanguageNumber = languageNumber,
                IsAllDay = appointmentData.IsAllDay,
                Start = appointmentData.StartDate,
                End = appointmentData.EndDate,
                TimeZoneName = appointmentData.TimeZoneName,
                Location = appointmentData.Location,
                Subject = appointmentData.Subject,
                Remarks = Nortavex.Controls.FormattedTextConverter.ConvertRtfToPlainText(remarks),
                Organizer = appointmentData.Organizer,
                Attendees = attendees.Where(x => x.UniqueId != x.MasterUniqueId).ToList(),
            };
        }

        /// <summary>
        /// Builds the input for reply content; the attendee list leaves out both the master record
        /// and the attendee who is replying.
        /// </summary>
        private MeetingResponseSource GetMeetingResponseSource(
            AttendeeEventAppointmentData appointmentData,
            CalendarInvitationParticipantStatus partStatus,
            string customText,
            AppointmentAttendee attendee,
            IEnumerable<AppointmentAttendee> attendees,
            int languageNumber)
        {
            return new MeetingResponseSource
            {
                Status = partStatus,
                LanguageNumber = languageNumber,
                IsAllDay = appointmentData.IsAllDay,
                Start = appointmentData.StartDate,
                End = appointmentData.EndDate,
                TimeZoneName = appointmentData.TimeZoneName,
                Location = appointmentData.Location,
                Subject = appointmentData.Subject,
                Attendee = attendee,
                Organizer = appointmentData.Organizer,
                Attendees = attendees.Where(x => x.UniqueId != x.MasterUniqueId && x.UniqueId != attendee.UniqueId).ToList(),
                CustomText = customText,
            };
        }

        /// <summary>
        /// Picks the language in order recipient item, then sender user, then portal default; for
        /// example an empty recipient and a sender with Id 42 use the user language of 42.
        /// </summary>
        private int GetLanguageNumber(ItemUniqueId senderUniqueId, ItemUniqueId recipientUniqueId)
        {
            if (!recipientUniqueId.IsEmpty)
            {
                var languageService = ContainerFactory.GetItem<ILanguageService>();
                return languageService.GetItemLanguageNumber(recipientUniqueId);
            }

            if (!senderUniqueId.IsEmpty)
            {
                return this.portal.TryGetUserLanguageNumber(senderUniqueId.Id);
            }

            return this.portal.TryGetPortalLanguageNumber();
        }

        /// <summary>
        /// Turns the recipient's email address into an item id by taking the first row of the email
        /// address table that matches it; with no email the recipient stays Empty, so the sender or
        /// portal language decides.
        /// </summary>
        private int GetLanguageNumber(ItemUniqueId senderUniqueId, string recipientEmail)
        {
            var recipientUniqueId = ItemUniqueId.Empty;
            if (!string.IsNullOrEmpty(recipientEmail))
            {
                // The address is quoted with CDBStr before it is put into the SQL text.
                var query = $@"SELECT EmailAddress_Item_ID, Item_BOID AS EmailAddress_Item_BOID
FROM tbw2EmailAddresses
JOIN tbw2Items ON Item_ID = EmailAddress_Item_ID
WHERE EmailAddress_Address = {BW2GlobalModule.CDBStr(recipientEmail)}";
                recipientUniqueId = this.portal.GetTableNoCacheUpdate(query)
                    .GetTableRows()
                    .Select(r =>
                        new ItemUniqueId(
                            Convert.ToInt64(r["EmailAddress_Item_ID"]),
                            Convert.ToInt64(r["EmailAddress_Item_BOID"])))
                    .FirstOrDefault();
            }

            return this.GetLanguageNumber(senderUniqueId, recipientUniqueId);
        }

        /// <summary>
        /// All catch blocks in this class log to this shared source through Error1.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Connectivity.Calendar");
    }
}
