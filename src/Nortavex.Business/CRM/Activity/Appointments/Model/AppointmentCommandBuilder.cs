/*
 * Turns an edited AppointmentModel into an ordered list of IAppointmentCommand objects, or into a
 * delete list for a this-and-future deletion. Build checks the model first, then takes one of four
 * paths: save one occurrence's attendees and resources, turn a single appointment into a series,
 * replace a whole series, or split a series at the edited occurrence. In the series paths the
 * CreateRecurrenceCommand comes first. The same instance is then handed to the later attendee and
 * resource creation commands as their recurrence resolver. Deletions of the original attendee and
 * resource appointments sit between them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class AppointmentCommandBuilder
    {
        /// <summary>
        /// Uses the model's first offered mode as the default; GetOccurrenceUpdateMode returns a
        /// non-empty array on every path, so First does not throw.
        /// </summary>
        public IReadOnlyList<IAppointmentCommand> Build(AppointmentModel appointment)
        {
            return Build(appointment, appointment.GetOccurrenceUpdateMode().First());
        }

        public IReadOnlyList<IAppointmentCommand> Build(AppointmentModel appointment, OccurrenceUpdateMode occurrenceUpdateMode)
        {
            // An attendee copy yields an empty list whatever mode is passed.
            if (appointment.IsAttendeeAppointment)
            {
                return Array.Empty<IAppointmentCommand>();
            }
            // A loaded series whose current pattern was cleared is rejected before any mode is
            // looked at.
            if (appointment.RecurrenceModel?.RecurrencePattern != null && appointment.CurrentRecurrencePattern == null)
            {
                throw new ArgumentException("It is not allowed to convert recurrence into a single appointment");
            }
            // Occurrence mode leaves the series alone, so the pattern must be unchanged; two null
            // patterns count as equal, which is how single appointments reach this branch.
            if (occurrenceUpdateMode == OccurrenceUpdateMode.Occurrence)
            {
                if (!Equals(appointment.CurrentRecurrencePattern, appointment.RecurrenceModel?.RecurrencePattern))
                {
                    throw new ArgumentException($"Update mode cannot be {OccurrenceUpdateMode.Occurrence} if appointment pattern has changed");
                }
                AssertOccurrenceBetweenPreviousAndNextOccurrences(appointment);
                var commands = new List<IAppointmentCommand>();
                if (appointment.IsNew)
                {
                    if (appointment.Attendees.Any())
                    {
                        commands.Add(new CreateAttendeeAppointmentsCommand(appointment.Attendees));
                    }
                    if (appointment.Resources.Any())
                    {
                        commands.Add(new CreateResourceAppointmentsCommand(appointment.Resources));
                    }
                }
                else
                {
                    // Checking the original list too means that clearing every attendee still
                    // emits a save command carrying the old list.
                    if (appointment.Attendees.Any() || appointment.OriginalAttendees.Any())
                    {
                        commands.Add(new SaveAttendeeAppointmentsCommand(appointment.Attendees, appointment.OriginalAttendees, null));
                    }
                    if (appointment.Resources.Any() || appointment.OriginalResources.Any())
                    {
                        commands.Add(new SaveResourceAppointmentsCommand(appointment.Resources, appointment.OriginalResources));
                    }
                }

                return commands;
            }

            if (appointment.CurrentRecurrencePattern == null)
            {
                throw new InvalidOperationException($"OccurrenceUpdateMode {occurrenceUpdateMode} requires recurrence pattern in appointment");
            }

            // No loaded series means a single appointment is becoming a recurrence. It must start
            // on the pattern's first day, and its start must not have moved from the original,
            // compared down to the time.
            if (appointment.RecurrenceModel == null)
            {
                AssertAppointmentStartDateIsRecurrencePatternStartDate(appointment);
                if (appointment.StartDate != appointment.OriginalStartDate)
                {
                    throw new ArgumentException($"Appointment original start date {appointment.OriginalStartDate:g} is different from start date {appointment.StartDate:g}");
                }

                var recurrenceCommand = new CreateRecurrenceCommand(appointment.CurrentRecurrencePattern, appointment.Attendees);
                var commands = new List<IAppointmentCommand> { recurrenceCommand };
                // Deletions are added only for stored appointments, after the series creation and
                // before the recreated attendees and resources.
                AddDeleteOriginalAttendeesAndResourcesCommands(appointment, commands);

                if (appointment.Attendees.Any())
                {
                    // Attendees get empty ids and recurrenceCommand as their resolver, tying them
                    // to the new series.
                    commands.Add(new CreateAttendeeAppointmentsCommand(RecreateAttendees(appointment), recurrenceCommand));
                }

                if (appointment.Resources.Any())
                {
                    commands.Add(new CreateResourceAppointmentsCommand(RecreateResources(appointment), recurrenceCommand));
                }

                return commands;
            }

            // Recurrence mode replaces the whole series: create the new one, delete the old one
            // with this appointment named as excluded, then recreate attendees and resources.
            if (occurrenceUpdateMode == OccurrenceUpdateMode.Recurrence)
            {
                AssertAppointmentStartDateIsRecurrencePatternStartDate(appointment);
                var recurrenceCommand = new CreateRecurrenceCommand(appointment.CurrentRecurrencePattern, appointment.Attendees);
                var commands = new List<IAppointmentCommand> { recurrenceCommand };
                AddDeleteOriginalAttendeesAndResourcesCommands(appointment, commands);
                commands.Add(new DeleteRecurrenceCommand(appointment.RecurrenceModel.Id, appointment.Id));

                if (appointment.Attendees.Any())
                {
                    commands.Add(new CreateAttendeeAppointmentsCommand(RecreateAttendees(appointment), recurrenceCommand));
                }

                if (appointment.Resources.Any())
                {
                    commands.Add(new CreateResourceAppointmentsCommand(RecreateResources(appointment), recurrenceCommand));
                }

                return commands;
            }

            // Splits the series at this occurrence. The new pattern starts on the appointment's
            // date and keeps the current effective end date. Its times of day come from the edited
            // start and end.
            if (occurrenceUpdateMode == OccurrenceUpdateMode.ThisAndFutureOccurrences)
            {
                var commands = new List<IAppointmentCommand>();

                var createRecurrenceCommand = new CreateRecurrenceCommand(
                    appointment.CurrentRecurrencePattern.Create(
                        startDate: appointment.StartDate.Date,
                        endDate: appointment.CurrentRecurrencePattern.EffectiveEndDate,
                        startTime: appointment.StartDate.TimeOfDay,
                        endTime: appointment.EndDate.TimeOfDay),
                    appointment.Attendees);

                commands.Add(createRecurrenceCommand);
                AddDeleteOriginalAttendeesAndResourcesCommands(appointment, commands);
                // Passing false keeps this appointment when it is the first occurrence and the old
                // series is deleted.
                commands.Add(GetCompleteOrDeleteRecurrenceCommand(appointment, false));

                if (appointment.Attendees.Any())
                {
                    commands.Add(new CreateAttendeeAppointmentsCommand(RecreateAttendees(appointment), createRecurrenceCommand));
                }

                if (appointment.Resources.Any())
                {
                    commands.Add(new CreateResourceAppointmentsCommand(RecreateResources(appointment), createRecurrenceCommand));
                }
                return commands;
            }

            throw new InvalidOperationException("Cannot determine required operations");
        }

        private static void AddDeleteOriginalAttendeesAndResourcesCommands(AppointmentModel appointment, List<IAppointmentCommand> commands)
        {
            if (!appointment.IsNew)
            {
                if (appointment.OriginalAttendees.Any())
                {
                    commands.Add(new DeleteAttendeeAppointmentsCommand(appointment.OriginalAttendees));
                }
                if (appointment.OriginalResources.Any())
                {
                    commands.Add(new DeleteResourceAppointmentsCommand(appointment.OriginalResources));
                }
            }
        }

        /// <summary>
        /// Only this-and-future deletion is handled. The single command either deletes the series,
        /// this appointment included, or ends it at the previous occurrence.
        /// </summary>
        public IReadOnlyList<IAppointmentCommand> BuildDelete(AppointmentModel appointment, OccurrenceUpdateMode occurrenceUpdateMode)
        {
            if (occurrenceUpdateMode == OccurrenceUpdateMode.ThisAndFutureOccurrences)
            {
                return new List<IAppointmentCommand>
                {
                    GetCompleteOrDeleteRecurrenceCommand(appointment, deleteAppointment: true)
                };
            }
            throw new InvalidOperationException("Cannot determine required operations");
        }

        /// <summary>
        /// On the first occurrence nothing of the old series remains before it, so the series is
        /// deleted. Otherwise it is completed at the previous occurrence's date; for occurrence 4,
        /// CalculateOccurrenceDate(3) becomes the end date. Index and dates come from the original
        /// pattern.
        /// </summary>
        private static IAppointmentCommand GetCompleteOrDeleteRecurrenceCommand(AppointmentModel appointment, bool deleteAppointment)
        {
            if (appointment.IsFirstOccurrence)
            {
                return new DeleteRecurrenceCommand(appointment.RecurrenceModel.Id, deleteAppointment ? ItemUniqueId.Empty : appointment.Id);
            }
            return new CompleteRecurrenceCommand(
                endDate: appointment.RecurrenceModel.RecurrencePattern.CalculateOccurrenceDate(appointment.OccurrenceIndex - 1),
                recurrenceId: appointment.RecurrenceModel.Id);
        }

        private static void AssertAppointmentStartDateIsRecurrencePatternStartDate(AppointmentModel appointment)
        {
            // Only calendar dates are compared, so a changed time of day passes.
            if (appointment.StartDate.Date != appointment.CurrentRecurrencePattern.StartDate)
            {
                throw new ArgumentException($"Appointment start date {appointment.StartDate.Date:d} is different from recurrence pattern start date {appointment.CurrentRecurrencePattern.StartDate.Date:d}");
            }
        }

        /// <summary>
        /// Keeps a moved occurrence between its neighbours, with the index taken from the original
        /// start date. If occurrence 2 falls on the 8th and occurrence 4 on the 22nd, occurrence 3
        /// may move from the 9th to the 21st. The first occurrence cannot move earlier than its
        /// original date. The last one of a limited series cannot move later than its original
        /// date.
        /// </summary>
        private void AssertOccurrenceBetweenPreviousAndNextOccurrences(AppointmentModel appointment)
        {
            var pattern = appointment.CurrentRecurrencePattern;
            if (pattern == null)
            {
                return;
            }
            // A move within the same day cannot cross a neighbour, so it is not checked.
            if (appointment.StartDate.Date == appointment.OriginalStartDate.Date)
            {
                return;
            }
            var occurrenceIndex = pattern.CalculateOccurrenceIndex(appointment.OriginalStartDate);
            var earliestDate = (occurrenceIndex <= 1 ? appointment.OriginalStartDate : pattern.CalculateOccurrenceDate(occurrenceIndex - 1).AddDays(1));
            var latestDate = (pattern.EffectiveNumberOfOccurrences == null || pattern.EffectiveNumberOfOccurrences > occurrenceIndex ? pattern.CalculateOccurrenceDate(occurrenceIndex + 1).AddDays(-1) : appointment.OriginalStartDate);
            if (appointment.StartDate.Date < earliestDate.Date || appointment.StartDate.Date > latestDate.Date)
            {
                var message = new LocalizableMessage("Appointment.OccurrenceDateRestriction", "Occurrence cannot start before the previous [{earliestDate:d}] or after the following occurrence [{latestDate:d}]");
                message.SetDateTime("earliestDate", earliestDate);
                message.SetDateTime("latestDate", latestDate);
                throw new LocalizableException(message);
            }
        }

        private static IEnumerable<AppointmentAttendee> RecreateAttendees(AppointmentModel appointment)
        {
            // Each copy gets ItemUniqueId.Empty as its id and 0 as its last argument, and keeps
            // master, related item and email. The sequence is lazy; the creation command
            // materialises it into a list.
            return appointment.Attendees.Select(x => new AppointmentAttendee(ItemUniqueId.Empty, x.MasterUniqueId, x.RelatedItemUniqueId, x.Email, 0));
        }

        private static IEnumerable<AppointmentResource> RecreateResources(AppointmentModel appointment)
        {
            return appointment.Resources.Select(x => new AppointmentResource(ItemUniqueId.Empty, x.MasterUniqueId, x.ResouceUniqueId));
        }
    }
}
