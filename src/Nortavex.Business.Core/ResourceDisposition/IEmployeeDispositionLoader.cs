/*
 * Declares queries that gather LoaderData for the disposition checks, each scoped to what one
 * change touches: a holiday date on a calendar, a date range with task or employee ids, a non-work
 * time, a calendar assignment being added, changed or removed, or a list of employee calendar
 * filters.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.ResourceDisposition
{
    public interface IEmployeeDispositionLoader
    {
        LoaderData LoadTasksOnHoliday(DateTime date, long calendarId);

        LoaderData LoadTasks(DateTime start, DateTime end, IEnumerable<long> taskIds);
        LoaderData LoadEmployeeTasks(DateTime start, DateTime end, long employeeId);
        LoaderData LoadEmployeeTasks(DateTime start, DateTime end, IEnumerable<long> employeeIds);
        LoaderData LoadEmployeeTasksOnNonWorkTime(NonWorkTimeInfo nonWorkTime);
        LoaderData LoadEmployeeTasksOnCalendarNewAssignment(long employeeId, long calendarId, DateTime date);
        LoaderData LoadEmployeeTasksOnCalendarAssignmentChange(DateTime date, long newCalendarId, long workCalendarAssignmentId);
        LoaderData LoadEmployeeTasksOnCalendarUnassignment(long workCalendarAssignmentId);
        LoaderData LoadEmployeeCalendars(IList<EmployeeCalendarFilter> filters);
    }
}
