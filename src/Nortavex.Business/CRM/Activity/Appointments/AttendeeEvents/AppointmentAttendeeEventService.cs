/*
 * Turns appointment changes into meeting-message commands and queues each one as a job inside the
 * caller's DBScript, so the emails are produced later by a job rather than during the save. The
 * service compares attendee lists, skips appointments that have already started, and builds one
 * AttendeeEventAppointmentData snapshot through Create before choosing a request, cancellation or
 * response command. QueueMeetingMessageStorage serializes every command to JSON under its runtime
 * class name, so the stored parameter key names the command type. Nothing is queued for real until
 * the caller executes the DBScript, so the jobs go through together with the appointment change.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using Newtonsoft.Json;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents
{
    /// <summary>
    /// Every public method only adds jobs to the DBScript it is given; executing the script is left
    /// to the caller.
    /// </summary>
    public class AppointmentAttendeeEventService : IAppointmentAttendeeEventService
    {
        private readonly IQueueMeetingMessageStorage queueMeetingMessageStorage;
        private readonly IAppointmentAttendeeiCalUidResolver appointmentAttendeeiCalUidResolver;
        /// <summary>
        /// Supplies both the current time for the already-started checks and the local time zone
        /// written into every payload.
        /// </summary>
        private readonly ITimeService timeService;

        public AppointmentAttendeeEventService(IQueueMeetingMessageStorage queueMeetingMessageService,
            IAppointmentAttendeeiCalUidResolver appointmentAttendeeiCalUidResolver,
            ITimeService timeService)
        {
            queueMeetingMessageStorage = queueMeetingMessageService;
            this.appointmentAttendeeiCalUidResolver = appointmentAttendeeiCalUidResolver;
            this.timeService = timeService;
        }

        public void QueueAppointmentCreatedToDBScript(DBScript dbs, IAppointmentAttendeeEventSource appointment, IReadOnlyList<AppointmentAttendee> attendees)
        {
            // An empty attendee list means no one to invite, so the method stops before any time
            // check or payload work.
            if (!attendees.Any()) return;

            // An appointment whose start is earlier than the service's current time gets no
            // invitation; for example, saving at 10:00 an appointment that starts at 09:30 queues
            // nothing.
            if (appointment.StartDate < timeService.Now)
            {
                return; // skip creating meeting request
            }

            // The snapshot is built once and shared by whichever command is queued below.
            var appointmentData = AttendeeEventAppointmentData.Create(appointment, timeService);
            // Occurrences of a series never get a new request of their own; only an occurrence
            // that is a recurrence exception is sent, and it goes out as an update.
            if (appointment.IsOccurrence)
            {
                if (appointment.IsRecurrenceException)
                {
                    // occurrences are created without a recurrence pattern because it's automatically created together with the parent recurring appointment
                    var queueOccurrenceCommand = new QueueMeetingRequestCommand
                    {
                        Attendees = attendees,
                        AllAttendees = attendees,
                        AppointmentData = appointmentData,
                        IsUpdate = true // attendee will be sent an update request which will look like a new event, but will not overwrite parent event
                    };
                    queueMeetingMessageStorage.AddCommand(dbs, queueOccurrenceCommand);
                }
                return; // do not queue meeting request for occurrences
            }

            // queue meeting request for a single appointment

            var queueAppointmentCommand = new QueueMeetingRequestCommand
            {
                Attendees = attendees,
                AllAttendees = attendees,
                AppointmentData = appointmentData
            };
            queueMeetingMessageStorage.AddCommand(dbs, queueAppointmentCommand);
        }

        /// <summary>
        /// Unlike the create path, an empty attendee list does not return early; each branch below
        /// checks its own list, so with no current and no original attendees nothing is queued.
        /// </summary>
        public void QueueAppointmentUpdatedToDBScript(DBScript dbs, IAppointmentAttendeeEventSource appointment, IReadOnlyList<AppointmentAttendee> attendees, IReadOnlyList<AppointmentAttendee> originalAttendees)
        {
            if (appointment.StartDate < timeService.Now)
            {
                return; // skip queueing meeting request
            }

            // queue processing occurs in a BW2 job operating on UTC time
            // we cannot guarantee local timezone time
            var appointmentData = AttendeeEventAppointmentData.Create(appointment, timeService);

            // sort attendees

            var newAttendees = attendees.Except(originalAttendees).ToList();

            // These lists rely on AppointmentAttendee equality: with original {A, B} and current
            // {B, C}, new is {C}, removed is {A} and existing is {B}.
            var removedAttendees = originalAttendees.Except(attendees).ToList();

            var existingAttendees = originalAttendees.Intersect(attendees).ToList();

            // New attendees get a plain request, while AllAttendees still lists everyone currently
            // on the appointment.
            if (newAttendees.Any())
            {
                var queueCreateCommand = new QueueMeetingRequestCommand
                {
                    Attendees = newAttendees,
                    AllAttendees = attendees,
                    AppointmentData = appointmentData
                };
                queueMeetingMessageStorage.AddCommand(dbs, queueCreateCommand);
            }

            // Attendees kept from before are re-sent only when the source reports that the change
            // affects them, and then as an update rather than a new request.
            if (existingAttendees.Any() && appointment.AffectsExistingAttendees)
            {
                // update existing attendees if needed

                var queueCreateCommand = new QueueMeetingRequestCommand
                {
                    Attendees = existingAttendees,
                    AllAttendees = attendees,
                    AppointmentData = appointmentData,
                    IsUpdate = true
                };
                queueMeetingMessageStorage.AddCommand(dbs, queueCreateCommand);
            }

            // Removed attendees are cancelled by iCal UID, resolved per attendee with the
            // occurrence or single-appointment lookup depending on the appointment kind.
            if (removedAttendees.Any())
            {
                // remove dropped attendees

                var removedAttendeeICalUids = removedAttendees.Select(attendee => appointment.IsOccurrence
                    ? appointmentAttendeeiCalUidResolver.GetOccurrenceAttendeeICalUId(attendee)
                    : appointmentAttendeeiCalUidResolver.GetSingleAppointmentAttendeeICalUId(attendee))
                    .ToArray();

                // AllAttendees is the original list here, because the removed people are no longer
                // in the current one.
                var queueCommand = new QueueMeetingCancellationCommand
                {
                    Attendees = removedAttendees,
                    iCalUids = removedAttendeeICalUids,
                    AllAttendees = originalAttendees,
                    AppointmentData = appointmentData
                };
                queueMeetingMessageStorage.AddCommand(dbs, queueCommand);
            }
        }

        /// <summary>
        /// Deletion cancels for every given attendee and uses the same empty-list and
        /// already-started guards as creation.
        /// </summary>
        public void QueueAppointmentDeletedToDBScript(DBScript dbs, IAppointmentAttendeeEventSource appointment, IReadOnlyList<AppointmentAttendee> attendees)
        {
            if (!attendees.Any()) return;

            if (appointment.StartDate < timeService.Now)
            {
                return; // skip queueing meeting request
            }
            
            // queue job processing occurs in a BW2 job operating on UTC time
            // we cannot guarantee local timezone time
            var appointmentData = AttendeeEventAppointmentData.Create(appointment, timeService);

            // One UID per attendee, in the same order as attendees, so iCalUids lines up index by
            // index with Attendees.
            var queuedAttendeeICalUids = attendees.Select(attendee => appointment.IsOccurrence
                    ? appointmentAttendeeiCalUidResolver.GetOccurrenceAttendeeICalUId(attendee)
                    : appointmentAttendeeiCalUidResolver.GetSingleAppointmentAttendeeICalUId(attendee))
                .ToArray();

            // Only this deletion cancellation carries the recurrence pattern; the removed-attendee
            // cancellation in the update path leaves it unset.
            var queueCommand = new QueueMeetingCancellationCommand
            {
                Attendees = attendees,
                iCalUids = queuedAttendeeICalUids,
                AllAttendees = attendees,
                RecurrencePattern = appointment.RecurrencePattern,
                AppointmentData = appointmentData
            };

            queueMeetingMessageStorage.AddCommand(dbs, queueCommand);
        }

        /// <summary>
        /// Responses have no attendee or start-date guard: each call queues exactly one response
        /// command, identified by the appointment's own ICalUid.
        /// </summary>
        public void QueueAppointmentInvitationStatusUpdatedToDBScript(DBScript dbs, IAppointmentAttendeeEventSource appointment, AppointmentAttendee attendee, CalendarInvitationParticipantStatus invitationStatus, string customText)
        {
            var appointmentData = AttendeeEventAppointmentData.Create(appointment, timeService);

            var queueCommand = new QueueMeetingResponseCommand
            {
                Attendee = attendee,
                ICalUid = appointment.ICalUid,
                ParticipationStatus = invitationStatus,
                AppointmentData = appointmentData,
                CustomText = customText
            };

            queueMeetingMessageStorage.AddCommand(dbs, queueCommand);
        }
    }

    /// <summary>
    /// Cancellation payload; both methods that build it fill iCalUids in the same order as
    /// Attendees.
    /// </summary>
    public class QueueMeetingCancellationCommand : QueueMeetingMessageCommand
    {
        public IReadOnlyList<string> iCalUids { get; set; }
        public IReadOnlyList<AppointmentAttendee> Attendees { get; set; }
        public IReadOnlyList<AppointmentAttendee> AllAttendees { get; set; }
        public Recurrence.Recurrence RecurrencePattern { get; set; }
    }
    
    /// <summary>
    /// Each call adds a separate job under the fixed job code, named by a fresh GUID, so repeated
    /// commands for the same appointment become separate jobs.
    /// </summary>
    public class QueueMeetingMessageStorage : IQueueMeetingMessageStorage
    {
        private const string CreateCalendarEmailsJobCode = "CreateCalendarEmails";
        
        public void AddCommand(DBScript dbs, QueueMeetingMessageCommand command)
        {
            // The only parameter key is the command's runtime class name, for example
            // QueueMeetingRequestCommand, and its value is the whole command, AppointmentData
            // included, as compact JSON.
            JobEngine.AddJobToDBScript(dbs, CreateCalendarEmailsJobCode, Guid.NewGuid().ToString(), new System.Collections.Specialized.NameValueCollection
            {
                {command.GetType().Name, JsonConvert.SerializeObject(command, Formatting.None)}
            }, 0, "");
        }
    }

    public class QueueMeetingResponseCommand : QueueMeetingMessageCommand
    {
        public CalendarInvitationParticipantStatus ParticipationStatus { get; set; }
        public AppointmentAttendee Attendee { get; set; }
        public string ICalUid { get; set; }
        public string CustomText { get; set; }
    }

    /// <summary>
    /// Request payload: Attendees receive this message, AllAttendees is the full attendee list at
    /// queue time, and IsUpdate is set for existing attendees and for recurrence exceptions.
    /// </summary>
    public class QueueMeetingRequestCommand : QueueMeetingMessageCommand
    {
        public bool IsUpdate { get; set; }
        public IReadOnlyList<AppointmentAttendee> Attendees { get; set; }
        public IReadOnlyList<AppointmentAttendee> AllAttendees { get; set; }
    }

    /// <summary>
    /// Snapshot of the appointment fields a meeting message needs, captured when the command is
    /// queued and serialized with it.
    /// </summary>
    public class AttendeeEventAppointmentData
    {
        public string Subject { get; set; }
        public string Location { get; set; }
        public DateTimeOffset StartDate { get; set; }
        public DateTimeOffset EndDate { get; set; }
        public string TimeZoneName { get; set; }
        public string TimeZoneId { get; set; }
        public bool IsAllDay { get; set; }
        public bool IsOccurrence { get; set; }
        public DateTimeOffset OriginalStartDate { get; set; }
        public AppointmentOrganizer Organizer { get; set; }
        public bool IsPublic { get; set; }

        /// <summary>
        /// With the constructor private, code outside this class can build an instance only through
        /// Create.
        /// </summary>
        private AttendeeEventAppointmentData() { }

        /// <summary>
        /// Time zone name and id come from the time service's local zone, not from the appointment;
        /// a DateTime.MinValue original start is kept as DateTimeOffset.MinValue instead of being
        /// converted.
        /// </summary>
        public static AttendeeEventAppointmentData Create(
            IAppointmentAttendeeEventSource appointment, ITimeService timeService)
        {
            // Meeting requests are sent asynchronously using BW2 job engine jobs
            // In this case we cannot guarantee appointment organizer session local timezone
            // Hence we have to send local appointment times along with its timezoneId, not a full iCal timezone spec
            // The other option would be to sent GMT (UTC) appointment times along with the full iCal timezone spec
            return new AttendeeEventAppointmentData
            {
                Subject = appointment.Subject,
                StartDate = timeService.ToDateTimeOffset(appointment.StartDate),
                EndDate = timeService.ToDateTimeOffset(appointment.EndDate),
                TimeZoneName = timeService.LocalTimeZone.DisplayName,
                TimeZoneId = timeService.LocalTimeZone.Id,
                IsAllDay = appointment.IsAllDay,
                OriginalStartDate = appointment.OriginalStartDate != DateTime.MinValue 
                    ? timeService.ToDateTimeOffset(appointment.OriginalStartDate) 
                    : DateTimeOffset.MinValue,
                Location = appointment.Location,
                Organizer = appointment.Organizer,
                IsOccurrence = appointment.IsOccurrence,
                IsPublic = appointment.IsPublic
            };
        }
    }

    /// <summary>
    /// Base of all queued message commands; the appointment snapshot is the one field they all
    /// share.
    /// </summary>
    public abstract class QueueMeetingMessageCommand
    {
        public AttendeeEventAppointmentData AppointmentData { get; set; }
    }
}
