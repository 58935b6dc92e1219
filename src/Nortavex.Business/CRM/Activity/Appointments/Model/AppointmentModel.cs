/*
 * Holds an appointment's edited state beside the originals it was loaded with, and works out which
 * update modes an edit allows. The constructor stores the original series, attendees and
 * resources, and the current pattern starts as the original one. Current attendees and resources
 * start empty until SetAttendees and SetResources are called. SetDates records the loaded dates,
 * UpdateDates changes only the current ones, and GetOccurrenceUpdateMode compares both sides.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{   
    public class AppointmentModel
    {
        /// <summary>
        /// Start and end as given to SetDates; UpdateDates leaves them untouched so that time edits
        /// can be detected.
        /// </summary>
        private DateTime startDateOriginalValue;
        private DateTime endDateOriginalValue;

        public ItemUniqueId Id { get; set; }

        public ItemUniqueId AssigneeId { get; set; }

        public DateTime OriginalStartDate { get; private set; }
        public DateTime StartDate { get; private set; }
        public DateTime EndDate { get; private set; }

        public bool IsAttendeeAppointment { get; set; }

        public AppointmentAttendee[] Attendees { get; private set; }
        public AppointmentAttendee[] OriginalAttendees { get; }

        public AppointmentResource[] Resources { get; private set; }
        public AppointmentResource[] OriginalResources { get; private set; }

        public RecurrenceModel RecurrenceModel { get; }
        public Recurrence.Recurrence CurrentRecurrencePattern { get; private set; }
        private Recurrence.Recurrence OriginalRecurrencePattern => RecurrenceModel?.RecurrencePattern;
        public bool RecurrenceUpdatePropertiesHaveChanged { get; set; }

        /// <summary>
        /// An Id of zero marks an appointment not yet stored.
        /// </summary>
        public bool IsNew => Id.Id == 0;

        public AppointmentModel(RecurrenceModel originalRecurrence, AppointmentAttendee[] originalAttendees, AppointmentResource[] originalResources)
        {
            RecurrenceModel = originalRecurrence;
            CurrentRecurrencePattern = originalRecurrence?.RecurrencePattern;
            OriginalAttendees = originalAttendees ?? Array.Empty<AppointmentAttendee>();
            // Current lists start empty, so an existing appointment with attendees counts as
            // changed unless the caller sets matching lists.
            Attendees = Array.Empty<AppointmentAttendee>();
            OriginalResources = originalResources ?? Array.Empty<AppointmentResource>();
            Resources = Array.Empty<AppointmentResource>();
        }

        public void SetAttendees(IEnumerable<AppointmentAttendee> attendees)
        {
            if (attendees == null)
            {
                throw new ArgumentNullException(nameof(attendees));
            }
            // Seeding with AssigneeId rejects an attendee tied to the assignee as well as
            // duplicates, so AssigneeId must be set first. The input is enumerated twice, by Any
            // and then by ToArray.
            var relatedItemHashset = new HashSet<ItemUniqueId>() { AssigneeId };
            if (attendees.Any(x => !relatedItemHashset.Add(x.RelatedItemUniqueId)))
            {
                throw new ArgumentException("Attendee related items should be unique");
            }
            Attendees = attendees.ToArray();
        }

        public void SetResources(IEnumerable<AppointmentResource> resources)
        {
            if (resources == null)
            {
                throw new ArgumentNullException(nameof(resources));
            }
            var resourceHashset = new HashSet<ItemUniqueId>();
            if (resources.Any(x => !resourceHashset.Add(x.ResouceUniqueId)))
            {
                throw new ArgumentException("Resources should be unique");
            }
            Resources = resources.ToArray();
        }

        public void SetRecurrencePattern(Recurrence.Recurrence pattern)
        {
            CurrentRecurrencePattern = pattern;
        }

        /// <summary>
        /// Fixes OriginalStartDate and the baseline values that later UpdateDates calls are
        /// compared against.
        /// </summary>
        public void SetDates(DateTime startDate, DateTime endDate, DateTime originalStartDate)
        {
            StartDate = startDate;
            EndDate = endDate;
            OriginalStartDate = originalStartDate;
            startDateOriginalValue = startDate;
            endDateOriginalValue = endDate;
        }

        public void UpdateDates(DateTime startDate, DateTime endDate)
        {
            StartDate = startDate;
            EndDate = endDate;
        }

        public bool IsFirstOccurrence => OccurrenceIndex == 1;

        /// <summary>
        /// 1-based index of the original start date within the original pattern, so it stays the
        /// same after the occurrence moves. Throws when there is no series.
        /// </summary>
        public int OccurrenceIndex
        {
            get
            {
                if (RecurrenceModel == null)
                {
                    throw new InvalidOperationException("Appointment is not an occurrence");
                }
                return RecurrenceModel.RecurrencePattern.CalculateOccurrenceIndex(OriginalStartDate);
            }
        }

        /// <summary>
        /// The first element is the default used by Build. The checks run in order and the first
        /// match wins. So a pattern change outranks a date move, and a move to another day allows
        /// only Occurrence even when attendees also changed.
        /// </summary>
        public OccurrenceUpdateMode[] GetOccurrenceUpdateMode()
        {
            if (CurrentRecurrencePattern == null)
            {
                return new[] { OccurrenceUpdateMode.Occurrence };
            }
            if (IsAttendeeAppointment)
            {
                return new[] { OccurrenceUpdateMode.Occurrence };
            }
            if (OriginalRecurrencePattern == null)
            {
                return new[] { OccurrenceUpdateMode.Recurrence };
            }
            var differences = CurrentRecurrencePattern.GetDifferences(OriginalRecurrencePattern);
            // Any difference other than EndDate counts; an end-date change alone falls through.
            if ((differences & ~RecurrenceDifferences.EndDate) != 0)
            {
                return new[] { OccurrenceUpdateMode.ThisAndFutureOccurrences, OccurrenceUpdateMode.Recurrence };
            }
            if (StartDate.Date != OriginalStartDate.Date)
            {
                return new[] { OccurrenceUpdateMode.Occurrence };
            }
            if (RecurrenceModel.AssigneeId != AssigneeId)
            {
                return new[] { OccurrenceUpdateMode.ThisAndFutureOccurrences, OccurrenceUpdateMode.Recurrence };
            }
            // A time edit counts only when the value changed since SetDates and no longer matches
            // the pattern. With a pattern start of 09:00, loading 10:00 and editing back to 09:00
            // does not trigger it; loading 09:00 and editing to 10:00 does.
            if ((startDateOriginalValue != StartDate && StartDate.TimeOfDay != OriginalRecurrencePattern.StartTime)
                || (endDateOriginalValue != EndDate && EndDate.TimeOfDay != OriginalRecurrencePattern.EndTime))
            {
                return new[] { OccurrenceUpdateMode.Occurrence, OccurrenceUpdateMode.ThisAndFutureOccurrences, OccurrenceUpdateMode.Recurrence };
            }
            if (AttendeesHaveChanged)
            {
                return new[] { OccurrenceUpdateMode.Occurrence, OccurrenceUpdateMode.ThisAndFutureOccurrences, OccurrenceUpdateMode.Recurrence };
            }
            if (ResourcesHaveChanged)
            {
                return new[] { OccurrenceUpdateMode.Occurrence, OccurrenceUpdateMode.ThisAndFutureOccurrences, OccurrenceUpdateMode.Recurrence };
            }
            if (RecurrenceUpdatePropertiesHaveChanged)
            {
                return new[] { OccurrenceUpdateMode.Occurrence, OccurrenceUpdateMode.ThisAndFutureOccurrences, OccurrenceUpdateMode.Recurrence };
            }
            return new[] { OccurrenceUpdateMode.Occurrence };
        }

        /// <summary>
        /// The comparison is order-sensitive, so the same attendees in another order count as
        /// changed.
        /// </summary>
        private bool AttendeesHaveChanged => !Attendees.SequenceEqual(OriginalAttendees);
        private bool ResourcesHaveChanged => !Resources.SequenceEqual(OriginalResources);
    }
}
