/*
 * Declares calendar lookups for one or several employees over a date range, together with Assert
 * methods that guard changes to work calendars, holidays, additional work time, work-time
 * reductions and calendar assignments. The Assert methods return void, so a caller gets no result
 * value and learns of a refusal only through what the implementation does when it rejects a
 * change. The update variants take old and new values so both sides of a change can be checked.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.ResourceDisposition
{
    public interface IEmployeeWorkTime
    {
        IEmployeeCalendarInfo GetEmployeeCalendar(long employeeId, DateTime start, DateTime end);
        IEnumerable<IEmployeeCalendarInfo> GetEmployeeCalendars(IEnumerable<long> employeeIds, DateTime start, DateTime end);

        /// <summary>
        /// Receives the whole proposed set of work intervals for one weekday rather than a single
        /// interval.
        /// </summary>
        void AssertWorkCalendarChangeAllowed(long calendarId, DayOfWeek dayOfWeek, TimeInterval[] worktimes);

        void AssertHolidayCreate(long calendarId, DateTime date);
        void AssertHolidayUpdate(long oldCalendarId, long newCalendarId, DateTime oldDate, DateTime newDate);
        void AssertHolidayDelete(long calendarId, DateTime date);

        void AssertAdditionalWorkTimeCreate(AssignedDateTimeInterval t);
        void AssertAdditionalWorkTimeUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew);
        void AssertAdditionalWorkTimeDelete(AssignedDateTimeInterval t);

        void AssertWorkTimeReductionCreate(AssignedDateTimeInterval t);
        void AssertWorkTimeReductionUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew);
        void AssertWorkTimeReductionDelete(AssignedDateTimeInterval t);

        void AssertWorkCalendarAssignmentCreate(WorkCalendarAssignmentInfo assignment);
        void AssertWorkCalendarAssignmentUpdate(WorkCalendarAssignmentInfo oldAssignment, WorkCalendarAssignmentInfo newAssignment);
        void AssertWorkCalendarAssignmentDelete(WorkCalendarAssignmentInfo assignment);
    }
}
