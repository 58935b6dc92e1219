/*
 * Finds appointment bookings whose customer reminder time has passed and that have no sent date,
 * and hands each one to the booking notification service as a reminder command. OnExecute loads
 * the matching appointment ids with one SQL query. ProcessAppointmentBookings then opens each
 * appointment, builds the command from the appointment and its booking data, and closes the
 * appointment again. The job sets the default reschedule interval after success or an unexpected
 * error. It sets none after cancellation.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.Business.CRM.Activity.Appointments.Booking;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    public class CreateBookingReminderEmailsJob : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Connectivity.Calendar");

        public override void OnExecute()
        {
            base.OnExecute();

            try
            {
                IReadOnlyList<ItemUniqueId> appointmentUniqueIds = LoadAppointments();

                ProcessAppointmentBookings(appointmentUniqueIds);

                RescheduleFromNow = GetDefaultRescheduleFromNow();
            }
            catch (BW2CancelledException)
            {
                Status = ResultCode.Interrupted;
            }
            catch (Exception ex)
            {
                ts.Error(ex, "Failed to execute CreateBookingReminderEmailsJob");
                // Recording the exception in Results and in the job status sits in its own try, so
                // a failure there cannot stop the reschedule below.
                try
                {
                    Results["Exception"] = ex.ToString();
                    Results["Exception.StackTrace"] = ex.StackTrace;
                    UpdateJob(ex.Message, JobNotificationIconID: JobNotificationIcon.ID.Error);
                }
                catch
                {
                }

                RescheduleFromNow = GetDefaultRescheduleFromNow();
            }
        }

        private void ProcessAppointmentBookings(IEnumerable<ItemUniqueId> appointmentUniqueIds)
        {
            // Both services are resolved once and shared by every appointment in the run. The time
            // zone name therefore comes from the same time service value for every reminder.
            IBookingNotificationService bookingNotificationService = ContainerFactory.GetItem<IBookingNotificationService>();
            ITimeService timeService = ContainerFactory.GetItem<ITimeService>();

            foreach (var appointmentUniqueId in appointmentUniqueIds)
            {
                // Opening happens outside the per-item try, so an appointment that cannot be
                // opened ends the whole loop and reaches the outer handler in OnExecute.
                var appointment = Portal.OpenTypedItem<Appointment>(appointmentUniqueId);

                // Errors are caught per item so the loop continues; BW2CancelledException ends the
                // loop and goes to the outer handler.
                try
                {
                    AppointmentBookingSource appointmentBookingSource = new AppointmentBookingSource(appointment);

                    var queueCommand = new QueueBookingReminderCommand(){
                        AppointmentUniqueId = appointment.UniqueId,
                        EmployeeId = appointment.AssigneeUniqueId.Id,
                        CustomerEmail = appointmentBookingSource.AppointmentBooking.Email,
                        CustomerName = appointmentBookingSource.AppointmentBooking.FullName,
                        StartDate = appointment.StartDate,
                        EndDate = appointment.EndDate,
                        Location = appointment.Location,
                        Subject = appointment.Subject,
                        TimeZoneName = timeService.LocalTimeZone.DisplayName
                    };

                    bookingNotificationService.HandleBookingReminder(queueCommand);
                }
                catch (Exception ex) when (!(ex is BW2CancelledException))
                {
                    ts.Error(ex, $"Failed to process appointment booking reminder {appointmentUniqueId.Id}");
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(appointment);
                }

                // Progress is reported after each appointment, including ones whose reminder
                // failed.
                UpdateJob("Processing");
            }

            UpdateJob("Completed");
        }

        private IReadOnlyList<ItemUniqueId> LoadAppointments()
        {
            // The comparison uses GETDATE(), so whether a reminder is due is judged by the
            // database server clock. A booking is selected only while its sent date is still NULL.
            string sql = $@"SELECT AppointmentBooking_Activity_ID FROM terpAppointmentBookings
WHERE AppointmentBooking_Customer_DateReminder < GETDATE() AND AppointmentBooking_Customer_DateReminderSent IS NULL";

            var dataTable = Portal.GetTable(sql);

            // Each row's activity id is paired with the appointment object id to form the key that
            // Portal.OpenTypedItem takes later.
            return dataTable.GetTableRows().Select(r => new ItemUniqueId(r.AsInt64("AppointmentBooking_Activity_ID"), Constants.Activities.Objects.Appointment.Id)).ToList();
        }
    }
}
