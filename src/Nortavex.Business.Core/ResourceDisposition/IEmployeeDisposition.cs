/*
 * Declares checks that report Overallocation results when a holiday, work-time change, calendar
 * assignment, non-work time or task would change how an employee's time is used. The update checks
 * take both the old and the new value, so an implementation can compare the state before and
 * after. The work-time and task checks return lists, while the calendar-assignment, non-work-time
 * and single-assignment checks return a single Overallocation.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.ResourceDisposition
{
    public interface IEmployeeDisposition
    {
        IList<Overallocation> ValidateHoliday(long oldCalendarId, long newCalendarId, DateTime oldDate, DateTime newDate);

        IList<Overallocation> ValidateAdditionalWorkTimeUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew);
        IList<Overallocation> ValidateAdditionalWorkTimeDelete(AssignedDateTimeInterval t);
        IList<Overallocation> ValidateWorkTimeReductionCreate(AssignedDateTimeInterval t);
        IList<Overallocation> ValidateWorkTimeReductionUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew);

        Overallocation ValidateWorkCalendarAssignmentCreate(WorkCalendarAssignmentInfo assignment);
        Overallocation ValidateWorkCalendarAssignmentUpdate(WorkCalendarAssignmentInfo oldAssignment, WorkCalendarAssignmentInfo newAssignment);
        Overallocation ValidateWorkCalendarAssignmentDelete(WorkCalendarAssignmentInfo assignment);

        Overallocation ValidateNonWorkTime(NonWorkTimeInfo nonworktime);

        /// <summary>
        /// Checks one employee against one task for a given amount of work.
        /// </summary>
        Overallocation ValidateEmployeeAssignment(TaskInfo task, long employeeId, TimeSpan work);
        IList<Overallocation> ValidateTask(TaskInfo task);
        IList<Overallocation> ValidateTasks(IEnumerable<TaskInfo> tasks);
    }
}
