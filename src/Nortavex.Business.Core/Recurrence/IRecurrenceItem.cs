/*
 * A recurring business item exposing its pattern, an attendee flag and a master id, and creating,
 * opening and deleting occurrences by date or creating them for a date range; covariant in T.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Recurrence
{
    public interface IRecurrenceItem<out T>
        where T : BusinessItem
    {
        Recurrence RecurrencePattern { get; }

        bool IsAttendeeRecurrence { get; }

        long MasterRecurrenceId { get; }

        T CreateOccurrenceItem(DateTime date);

        T OpenOccurrenceItem(DateTime date);

        IReadOnlyList<T> CreateOccurrenceItems(DateTime startDate, DateTime endDate);

        bool DeleteOccurrenceItem(DateTime date);
    }
}
