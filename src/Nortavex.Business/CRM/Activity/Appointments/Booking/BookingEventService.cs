/*
 * Queues customer booking e-mails into the caller's DBScript, together with a reminder
 * recalculation on updates. For an update it adds an SQL statement that recomputes the customer
 * reminder time and clears its sent marker, then adds a job. For a deletion it adds only the job.
 * Each job is a "CreateBookingEmails" job-engine entry that carries one command serialized as JSON
 * under its type name.
 */
using System;
using System.Collections.Specialized;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using Newtonsoft.Json;
using Nortavex.ObjectModel;
using Nortavex.Business.CRM.Activity.Appointments.MeetingMessages;

namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    public class BookingEventService : IBookingEventService
    {
        private readonly Nortavex.ITimeService timeService;
        public BookingEventService(Nortavex.ITimeService timeService)
        {
            this.timeService = timeService;
        }

        public void QueueAppointmentUpdatedToDBScript(DBScript dbs, AppointmentBooking appointmentBooking, Appointment appointment)
        {
            // Occurrences of a recurring appointment are rejected before anything is added, so the
            // throw leaves dbs unchanged.
            if (appointment.IsOccurrence)
                throw new ArgumentException("Booking is not supported for recurrences");
            // The original dates are the stored Activity_DateStart and Activity_DateEnd values,
            // which the e-mail shows beside the new times. Convert.ToDateTime turns a null
            // original value into DateTime.MinValue.
            var command = new QueueBookingUpdatedCommand
            {
                AppointmentUniqueId = appointment.UniqueId,
                EmployeeId = appointment.AssigneeUniqueId.Id,
                CustomerEmail = appointmentBooking.Email,
                CustomerName = appointmentBooking.FullName,
                StartDate = appointment.StartDate,
                EndDate = appointment.EndDate,
                Location = appointment.Location,
                Subject = appointment.Subject,
                TimeZoneName = timeService.LocalTimeZone.DisplayName,
                OriginalStartDate = Convert.ToDateTime(appointment.Properties["Activity_DateStart"].OriginalValue),
                OriginalEndDate = Convert.ToDateTime(appointment.Properties["Activity_DateEnd"].OriginalValue),
                CreatedByUserId = dbs.Portal.User.ID
            };

            // The reminder is the activity start minus the type's reminder minutes when the
            // reminder is active, else NULL. For example, a start at 10:00 with 30 minutes gives
            // 09:30. DateReminderSent is cleared alongside it.
            string sql = $@"UPDATE terpAppointmentBookings SET
AppointmentBooking_Customer_DateReminder = CASE WHEN AppointmentBookingType_Customer_ReminderActive = 1 THEN DATEADD(MINUTE, -AppointmentBookingType_Customer_ReminderMinutesBeforeStart, Activity_DateStart) ELSE NULL END
, AppointmentBooking_Customer_DateReminderSent = NULL 
FROM terpAppointmentBookings
JOIN terpAppointmentBookingTypes ON AppointmentBookingType_ID = AppointmentBooking_AppointmentBookingType_ID
JOIN terpActivities ON Activity_ID = AppointmentBooking_Activity_ID
AND AppointmentBooking_Activity_ID = {appointment.ID}";

            // The SQL is added before the job, so it comes first in the script.
            dbs.AddSQL(sql);
            AddCommand(dbs, command);
        }

        public void QueueAppointmentDeletedToDBScript(DBScript dbs, ItemUniqueId appointmentUniqueId, AppointmentBooking appointmentBooking, IAppointmentAttendeeEventSource appointment)
        {
            if (appointment.IsOccurrence)
                throw new ArgumentException("Booking is not supported for recurrences");

            // Unlike the update, the employee comes from the organizer and no original dates are
            // set; the appointment unique id is passed in separately.
            var command = new QueueBookingCancellationCommand
            {
                AppointmentUniqueId = appointmentUniqueId,
                EmployeeId = appointment.Organizer.UniqueId.Id,
                CustomerEmail = appointmentBooking.Email,
                CustomerName = appointmentBooking.FullName,
                StartDate = appointment.StartDate,
                EndDate = appointment.EndDate,
                Location = appointment.Location,
                Subject = appointment.Subject,
                TimeZoneName = timeService.LocalTimeZone.DisplayName,
                CreatedByUserId = dbs.Portal.User.ID,
            };

            AddCommand(dbs, command);
        }

        public void AddCommand(DBScript dbs, object command)
        {
            // Each call creates a separately named job from a fresh GUID. The collection key is
            // the command's runtime type name, for example "QueueBookingCancellationCommand",
            // because the parameter is typed object.
            JobEngine.AddJobToDBScript(dbs, "CreateBookingEmails",
                Guid.NewGuid().ToString(), new NameValueCollection
                {
                    { command.GetType().Name, JsonConvert.SerializeObject(command) }
                }, 0L, "");
        }
    }
}
