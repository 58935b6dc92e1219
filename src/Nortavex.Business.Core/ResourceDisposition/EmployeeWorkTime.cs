/*
 * Answers calendar queries and checks proposed changes to work calendars, holidays, interval
 * entries and calendar assignments. Each method asks the injected loader for a LoaderData snapshot
 * limited by one or two EmployeeCalendarFilter values, then applies the proposed change to those
 * in-memory objects. It then runs validation with ThrowException, so any rule violation reaches
 * the caller as an exception. VisitCalendars drives the holiday and interval checks by handing
 * each loaded work calendar and each loaded employee to an update delegate. The modified objects
 * are neither returned nor stored by these methods.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Nortavex.Business.ResourceDisposition
{
    public class EmployeeWorkTime : IEmployeeWorkTime
    {
        public EmployeeWorkTime(IEmployeeDispositionLoader loader)
        {
            m_Loader = loader;
        }


        /// Retrieves calendar information for a specific employee valid from the start date to the end date.
        /// <param name="employeeId">The specified employee</param>
        /// <param name="start">The start date of the validity of calendar information</param>
        /// <param name="end">The end date of the validity of calendar information</param>
        /// <returns>The corresponding calendar information of the specified employee</returns>
        public IEmployeeCalendarInfo GetEmployeeCalendar(long employeeId, System.DateTime start, System.DateTime end)
        {
            EmployeeCalendarFilter filter = new EmployeeCalendarFilter(start, end, employeeId, 0);

            LoaderData calendar = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { filter });

            return calendar.GetEmployee(employeeId);
        }

        public IEnumerable<IEmployeeCalendarInfo> GetEmployeeCalendars(IEnumerable<long> employeeIds, System.DateTime start, System.DateTime end)
        {
            EmployeeCalendarFilter filter = new EmployeeCalendarFilter(start, end, employeeIds, 0);
            LoaderData calendar = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { filter });

            // Results follow the order of employeeIds: a repeated id yields its employee again,
            // and an id with no loaded employee yields nothing. The query is deferred, so
            // employeeIds is enumerated again when the result is enumerated.
            return employeeIds.SelectMany(employeeId => calendar.employees.Where(i => i.Id == employeeId), (employeeId, employee) => employee);
        }


        public void AssertWorkCalendarChangeAllowed(long calendarId, System.DayOfWeek dayOfWeek, TimeInterval[] worktimes)
        {
            // Loads every employee using this calendar from DateTime.MinValue to
            // DateTime.MaxValue. Any such employee blocks the change outright, and the message
            // names the first one.
            LoaderData calendar = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(DateTime.MinValue, DateTime.MaxValue, 0, calendarId) });

            if (calendar.employees.Count > 0)
            {
                LocalizableException caller = new LocalizableException("AssignedWorkCalendarCannotBeModified", "A work calendar with employee assignments cannot be changed. Assigned employee: [{employee:Short}]");
                caller.LocalizableMessage.SetId("employee", calendar.employees[0].Id);
                throw caller;
            }

            // Reached only when no employee holds the calendar. The new day definition is applied
            // to the loaded calendar and validated, so an invalid day layout throws here.
            WorkCalendar p = calendar.GetWorkCalendar(calendarId);

            p.SetWorkDay(new WorkDay(dayOfWeek, worktimes));

            p.Validate(WorkCalendar.ValidationBehavior.ThrowException);
        }

        public void AssertHolidayCreate(long calendarId, DateTime date)
        {
            // The filter covers the single day [date, date + 1 day). The holiday is added with id
            // 0 to each loaded work calendar. Employees handed to the delegate are skipped by the
            // null check but are still validated as loaded.
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(date, date.AddDays(1), 0, calendarId) });
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) =>
            {
                if (calendar != null)
                {
                    calendar.AddHoliday(0, date, null);
                }
            });
        }

        public void AssertHolidayDelete(long calendarId, DateTime date)
        {
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(date, date.AddDays(1), 0, calendarId) });
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) =>
            {
                if (calendar != null)
                {
                    calendar.RemoveHoliday(date);
                }
            });
        }

        public void AssertHolidayUpdate(long oldCalendarId, long newCalendarId, DateTime oldDate, DateTime newDate)
        {
            // Old and new days are loaded in one request. Every loaded work calendar has the old
            // date removed and the new date added, whichever of the two filters brought it in.
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(oldDate, oldDate.AddDays(1), 0, oldCalendarId),
                                                                                                new EmployeeCalendarFilter(newDate, newDate.AddDays(1), 0, newCalendarId)});
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) =>
            {
                if (calendar != null)
                {
                    calendar.RemoveHoliday(oldDate);
                    calendar.AddHoliday(0, newDate, null);
                }
            });
        }

        public void AssertAdditionalWorkTimeCreate(AssignedDateTimeInterval t)
        {
            // The filter uses the interval's own dates, employee and calendar;
            // AddAdditionalWorkTime below decides whether the entry goes to the employee or to a
            // calendar.
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(t.Dates.Start, t.Dates.End, t.EmployeeId, t.CalendarId) });
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) => AddAdditionalWorkTime(calendar, employee, t));
        }

        public void AssertAdditionalWorkTimeDelete(AssignedDateTimeInterval t)
        {
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(t.Dates.Start, t.Dates.End, t.EmployeeId, t.CalendarId) });
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) => RemoveAdditionalWorkTime(calendar, employee, t));
        }

        public void AssertAdditionalWorkTimeUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew)
        {
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(tOld.Dates.Start, tOld.Dates.End, tOld.EmployeeId, tOld.CalendarId),
                                                                                                new EmployeeCalendarFilter(tNew.Dates.Start, tNew.Dates.End, tNew.EmployeeId, tNew.CalendarId)});
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) =>
            {
                // Removing the old entry before adding the new one means that, when both carry the
                // same Id, the removal by id cannot delete the freshly added entry. Validation
                // runs only after both steps, so the intermediate state is never checked.
                RemoveAdditionalWorkTime(calendar, employee, tOld);
                AddAdditionalWorkTime(calendar, employee, tNew);
            });
        }

        public void AssertWorkTimeReductionCreate(AssignedDateTimeInterval t)
        {
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(t.Dates.Start, t.Dates.End, t.EmployeeId, t.CalendarId) });
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) => AddWorkTimeReduction(calendar, employee, t));
        }

        public void AssertWorkTimeReductionDelete(AssignedDateTimeInterval t)
        {
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(t.Dates.Start, t.Dates.End, t.EmployeeId, t.CalendarId) });
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) => RemoveWorkTimeReduction(calendar, employee, t));
        }

        public void AssertWorkTimeReductionUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew)
        {
            LoaderData data = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(tOld.Dates.Start, tOld.Dates.End, tOld.EmployeeId, tOld.CalendarId),
                                                                                                new EmployeeCalendarFilter(tNew.Dates.Start, tNew.Dates.End, tNew.EmployeeId, tNew.CalendarId)});
            VisitCalendars(data, (WorkCalendar calendar, Employee employee) =>
            {
                RemoveWorkTimeReduction(calendar, employee, tOld);
                AddWorkTimeReduction(calendar, employee, tNew);
            });
        }

        /// <summary>
        /// Loads the employee's periods filtered from assignment.Date to DateTime.MaxValue plus the
        /// target calendar, then inserts the assignment with id 0. Only the period just created is
        /// validated, found by calendar id and start. A period already starting on that date makes
        /// AssignWorkCalendar throw AmbiguousCalendarAssignmentException; if the data holds no such
        /// employee, all checks are skipped.
        /// </summary>
        public void AssertWorkCalendarAssignmentCreate(WorkCalendarAssignmentInfo assignment)
        {
            LoaderData calendar = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(assignment.Date, DateTime.MaxValue, assignment.EmployeeId, 0),
                                                                                                new EmployeeCalendarFilter(assignment.Date, DateTime.MaxValue, new long[] {0}, assignment.CalendarId)});

            Employee employee = calendar.GetEmployee(assignment.EmployeeId);

            if (employee != null)
            {
                employee.AssignWorkCalendar(0, calendar.GetWorkCalendar(assignment.CalendarId), assignment.Date);

                foreach (EmployeeCalendar c in employee.Calendars)
                {
                    if (c.Id == assignment.CalendarId && c.Start == assignment.Date)
                    {
                        c.Validate(WorkCalendar.ValidationBehavior.ThrowException);
                        break;
                    }
                }
            }
        }
        public void AssertWorkCalendarAssignmentUpdate(WorkCalendarAssignmentInfo oldAssignment, WorkCalendarAssignmentInfo newAssignment)
        {
            // An update must keep the same non-zero assignment id and the same employee; only the
            // calendar and date may change.
            if (oldAssignment.Id == 0 || newAssignment.Id != oldAssignment.Id)
                throw new System.ArgumentException("AssertWorkCalendarAssignmentUpdate: work calendar assignment arguments should have the same id");

            if (oldAssignment.EmployeeId != newAssignment.EmployeeId)
                throw new System.ArgumentException(string.Format("Work calendar {0} is being assigned to another employee: {1} {2}. It is not allowed to change assignment employee", oldAssignment.CalendarId, oldAssignment.EmployeeId, newAssignment.EmployeeId));

            // The employee's whole timeline is loaded, so neighbouring periods are present when
            // removal and reassignment adjust their ends. This also lets ValidateCalendars find
            // intervals left outside every period.
            LoaderData calendar = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(DateTime.MinValue, DateTime.MaxValue, oldAssignment.EmployeeId, 0),
                                                                                                new EmployeeCalendarFilter(newAssignment.Date, DateTime.MaxValue, new long[] {0}, newAssignment.CalendarId)});
            Employee employee = calendar.GetEmployee(oldAssignment.EmployeeId);
            // Removing first means moving an assignment to the same date does not clash with
            // itself in AssignWorkCalendar's equal-start check.
            employee.RemoveWorkCalendar(oldAssignment.Id);
            employee.AssignWorkCalendar(newAssignment.Id, calendar.GetWorkCalendar(newAssignment.CalendarId), newAssignment.Date);
            employee.ValidateCalendars(WorkCalendar.ValidationBehavior.ThrowException);
        }

        public void AssertWorkCalendarAssignmentDelete(WorkCalendarAssignmentInfo assignment)
        {
            // The whole timeline is loaded again. After removal the preceding period absorbs the
            // range, and ValidateCalendars with ThrowException rejects the delete if an
            // employee-level interval would then start outside every period, as when the first
            // period is removed.
            LoaderData calendar = m_Loader.LoadEmployeeCalendars(new EmployeeCalendarFilter[] { new EmployeeCalendarFilter(DateTime.MinValue, DateTime.MaxValue, assignment.EmployeeId, 0) });

            Employee employee = calendar.GetEmployee(assignment.EmployeeId);

            employee.RemoveWorkCalendar(assignment.Id);

            employee.ValidateCalendars(WorkCalendar.ValidationBehavior.ThrowException);
        }


        /// <summary>
        /// A non-zero EmployeeId marks an employee-level interval, applied only to the employee
        /// with that id. Otherwise the interval is calendar-level and goes to the matching
        /// calendar, or to every calendar when CalendarId is 0. The remove and reduction helpers
        /// below follow the same rule.
        /// </summary>
        private void AddAdditionalWorkTime(WorkCalendar calendar, Employee employee, AssignedDateTimeInterval t)
        {
            if (t.EmployeeId != 0)
            {
                if (employee != null && t.EmployeeId == employee.Id)
                {
                    employee.AddAdditionalWorkTime(new NamedDateTimeInterval(t.Id, t.Name, t.Dates.Start, t.Dates.End));
                }
            }
            else
            {
                if (calendar != null && (t.CalendarId == calendar.Id || t.CalendarId == 0))
                {
                    calendar.AddAdditionalWorkTime(new NamedDateTimeInterval(t.Id, t.Name, t.Dates.Start, t.Dates.End));
                }
            }
        }

        private void RemoveAdditionalWorkTime(WorkCalendar calendar, Employee employee, AssignedDateTimeInterval t)
        {
            if (t.EmployeeId != 0)
            {
                if (employee != null && t.EmployeeId == employee.Id)
                {
                    employee.RemoveAdditionalWorkTime(t.Id);
                }
            }
            else
            {
                if (calendar != null && (t.CalendarId == calendar.Id || t.CalendarId == 0))
                {
                    calendar.RemoveAdditionalWorkTime(t.Id);
                }
            }
        }

        private void AddWorkTimeReduction(WorkCalendar calendar, Employee employee, AssignedDateTimeInterval t)
        {
            if (t.EmployeeId != 0)
            {
                if (employee != null && t.EmployeeId == employee.Id)
                {
                    employee.AddWorkTimeReduction(new NamedDateTimeInterval(t.Id, t.Name, t.Dates.Start, t.Dates.End));
                }
            }
            else
            {
                if (calendar != null && (t.CalendarId == calendar.Id || t.CalendarId == 0))
                {
                    calendar.AddWorkTimeReduction(new NamedDateTimeInterval(t.Id, t.Name, t.Dates.Start, t.Dates.End));
                }
            }
        }

        private void RemoveWorkTimeReduction(WorkCalendar calendar, Employee employee, AssignedDateTimeInterval t)
        {
            if (t.EmployeeId != 0)
            {
                if (employee != null && t.EmployeeId == employee.Id)
                {
                    employee.RemoveWorkTimeReduction(t.Id);
                }
            }
            else
            {
                if (calendar != null && (t.CalendarId == calendar.Id || t.CalendarId == 0))
                {
                    calendar.RemoveWorkTimeReduction(t.Id);
                }
            }
        }

        /// <summary>
        /// Each work calendar is updated with a null employee and validated at once; then each
        /// employee is handled the same way with a null calendar. The first failing validation
        /// throws and leaves later entries unvisited.
        /// </summary>
        private void VisitCalendars(LoaderData data, Action<WorkCalendar, Employee> update)
        {
            foreach (WorkCalendar calendar in data.workCalendars)
            {
                update(calendar, null);
                calendar.Validate(WorkCalendar.ValidationBehavior.ThrowException);
            }

            foreach (Employee employee in data.employees)
            {
                update(null, employee);
                employee.ValidateCalendars(WorkCalendar.ValidationBehavior.ThrowException);
            }
        }

        private IEmployeeDispositionLoader m_Loader;
        private static TraceSource ts = new TraceSource("Business.Projects.ResourceDisposition");
    }
}
