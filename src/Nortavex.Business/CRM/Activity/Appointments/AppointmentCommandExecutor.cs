/*
 * Runs a list of appointment commands against one DBScript, dispatching each command by its type
 * to the recurrence, attendee, resource or attendee-event service. Commands run in list order and
 * share the same script and appointment, so each one's queued SQL follows that order. Creating a
 * recurrence also queues SQL that links the appointment row to the new recurrence, copies its
 * start into the original start, and replaces its block date. Each service is resolved from the
 * container on first use.
 */
using OblaTec.BusinessSuite.Recurrences;
using System;
using System.Collections;
using System.Linq;
using System.Collections.Generic;
using System.Diagnostics;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser;
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;
using Nortavex.Business.CRM.Activity.Appointments.Model;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments {
    public class AppointmentCommandExecutor {
        private static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");
        private readonly Portal portal;
        /// <summary>
        /// Lazy resolution means a service is fetched from the container only when a command that
        /// needs it is run.
        /// </summary>
        private Lazy<IRecurrenceService> recurrenceService = new Lazy<IRecurrenceService>(() => ContainerFactory.GetItem<IRecurrenceService>());
        private Lazy<IAppointmentAttendeeService> attendeeService = new Lazy<IAppointmentAttendeeService>(() => ContainerFactory.GetItem<IAppointmentAttendeeService>());
        private Lazy<IAppointmentResourceService> resourceService = new Lazy<IAppointmentResourceService>(() => ContainerFactory.GetItem<IAppointmentResourceService>());
        private Lazy<IAppointmentAttendeeEventService> appointmentAttendeeEventService = new Lazy<IAppointmentAttendeeEventService>(() => ContainerFactory.GetItem<IAppointmentAttendeeEventService>());

        public AppointmentCommandExecutor(Portal portal) {
            this.portal = portal;
        }
        public void ExecuteCommands(DBScript dbs, Hashtable propertyResolver, Appointment appointment,
     IReadOnlyList<IAppointmentCommand> commands) {
            foreach (var command in commands) {
                switch (command) {
                    case CreateRecurrenceCommand createCommand: {
                            var recurrences = this.recurrenceService.Value.Create(dbs, appointment, createCommand.RecurrencePattern);
                            // Keyed by Item2, which is looked up with the assignee's ItemUniqueId
                            // on the next line; a duplicate key makes ToDictionary throw.
                            createCommand.EmployeeRecurrenceIds = recurrences.ToDictionary(x => x.Item2, x => x.Item1);

                            // Throws KeyNotFoundException if the created recurrences have no entry
                            // for the appointment's assignee.
                            ChangeRecurrenceOnSave(dbs, appointment, propertyResolver, createCommand.EmployeeRecurrenceIds[appointment.AssigneeUniqueId]);
                            continue;
                        }

                    case CompleteRecurrenceCommand x: {
                            this.recurrenceService.Value.Complete(dbs, x.RecurrenceId.Id, x.EndDate);
                            continue;
                        }
                    case DeleteRecurrenceCommand x: {
                            this.recurrenceService.Value.DeleteExceptAppointment(dbs, x.RecurrenceId.Id, x.ExcludeAppointmentId.Id);
                            continue;
                        }
                    case CreateAttendeeAppointmentsCommand x: {
                            var resolver = x.RecurrenceResolver;
                            // A resolver is built from stored attendee recurrences only when the
                            // command has none and the appointment already belongs to a recurrence
                            // (RecurrenceId not 0); otherwise an empty map is passed below.
                            if (resolver == null && appointment.RecurrenceId != 0L) {
                                resolver = new EmployeeRecurrenceDictionary(this.recurrenceService.Value.GetAttendeeRecurrences(appointment).ToDictionary(x => x.Item2.Id, x => x.Item1));
                            }
                            // An empty original list makes every given attendee count as new.
                            var attendees = this.attendeeService.Value.SaveAttendees(dbs, appointment, x.Attendees, Array.Empty<AppointmentAttendee>(), resolver?.GetEmployeeRecurrenceIds() ?? new Dictionary<long, ItemUniqueId>());
                            this.appointmentAttendeeEventService.Value.QueueAppointmentCreatedToDBScript(dbs, appointment, attendees);
                            continue;
                        }
                    case DeleteAttendeeAppointmentsCommand x: {
                            this.attendeeService.Value.DeleteAttendees(dbs, x.Attendees);

                            // Each removed attendee's UniqueId also has its recurrence block date
                            // removed.
                            var blockDateService = new RecurrenceBlockDatesService(portal);
                            foreach (var item in x.Attendees) {
                                blockDateService.DeleteAppointmentBlockDate(dbs, item.UniqueId.Id);
                            }

                            continue;
                        }
                    case SaveAttendeeAppointmentsCommand x: {
                            var attendees = this.attendeeService.Value.SaveAttendees(dbs, appointment, x.Attendees, x.OriginalAttendees, x.RecurrenceResolver?.GetEmployeeRecurrenceIds() ?? new Dictionary<long, ItemUniqueId>());
                            this.appointmentAttendeeEventService.Value.QueueAppointmentUpdatedToDBScript(dbs, appointment, attendees, x.OriginalAttendees);
                            continue;
                        }
                    case CreateResourceAppointmentsCommand x: {
                            this.resourceService.Value.SaveResources(dbs, appointment, x.Resources, Array.Empty<AppointmentResource>());
                            continue;
                        }
                    case DeleteResourceAppointmentsCommand x: {
                            this.resourceService.Value.DeleteResources(dbs, x.Resources);
                            continue;
                        }
                    case SaveResourceAppointmentsCommand x: {
                            this.resourceService.Value.SaveResources(dbs, appointment, x.Resources, x.OriginalResources);
                            continue;
                        }

                    default:
                        // A null command matches no case and lands here; command?.GetType() is
                        // then null, so the message ends with an empty type name.
                        throw new NotSupportedException("Unsupported appointment command " + command?.GetType().Name);
                }
            }
        }

        /// <summary>
        /// Points the appointment at the given recurrence both in memory and in the queued SQL.
        /// </summary>
        private void ChangeRecurrenceOnSave(DBScript dbs, Appointment appointment, Hashtable propertyResolver, ItemUniqueId recurrenceUniqueId) {
            appointment.Properties["CalendarActivity_DateOriginalStart"].Value = appointment.StartDate;

            // An appointment without an ID has no row yet, so a resolver string obtained from its
            // GUID stands in for the numeric ID in the SQL.
            string resolverId = appointment.ID != 0 ? appointment.ID.ToString() : ResolveID.GetResolverString(dbs, appointment.GUID);
            dbs.AddSQL($@"UPDATE terpActivities SET Activity_Recurrence_ID = {ResolveID.GetResolverString(dbs, recurrenceUniqueId.Guid)}
WHERE Activity_ID = {resolverId}");

            // Sets the stored original start from the stored start date, matching the in-memory
            // value set above.
            dbs.AddSQL($@"UPDATE twofCalendarActivities SET CalendarActivity_DateOriginalStart = Activity_DateStart
FROM terpActivities
JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
WHERE Activity_ID = {resolverId}");

            var blockDateService = new RecurrenceBlockDatesService(this.portal);
            // Only an appointment already saved can have an old block date to delete before the
            // new one is added.
            if (appointment.ID != 0) {
                blockDateService.DeleteAppointmentBlockDate(dbs, appointment.ID);
            }
            blockDateService.BlockDate(dbs, appointment.StartDate, recurrenceUniqueId, appointment.UniqueId, appointment.StartDate, appointment.EndDate);

            // propertyResolver may be null; when given, Activity_Recurrence_ID is mapped to the
            // new recurrence so later statements can resolve it.
            if (propertyResolver != null) {
                propertyResolver["Activity_Recurrence_ID"] = new ResolveID(recurrenceUniqueId);
            }
        }

        /// <summary>
        /// Wraps an already built map so the attendee case can pass it where a resolver is
        /// expected.
        /// </summary>
        class EmployeeRecurrenceDictionary : IEmployeeRecurrenceResolver {
            readonly Dictionary<long, ItemUniqueId> employeRecurrenceIds;
            public EmployeeRecurrenceDictionary(Dictionary<long, ItemUniqueId> employeRecurrenceIds) {
                this.employeRecurrenceIds = employeRecurrenceIds;
            }

            public IDictionary<long, ItemUniqueId> GetEmployeeRecurrenceIds() {
                return this.employeRecurrenceIds;
            }
        }
    }
}
