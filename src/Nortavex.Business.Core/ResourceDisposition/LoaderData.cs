/*
 * Holds the tasks, employees and work calendars returned by one loader call, which the disposition
 * code then edits in memory and checks. Lookups scan the lists in order and return the first match
 * by id, or null when none matches. ValidateCalendars asks each calendar, then each employee, to
 * validate calendars.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Business.ResourceDisposition
{
    public class LoaderData
    {
        public readonly IList<Task> tasks;
        public readonly IList<Employee> employees;
        public readonly IList<WorkCalendar> workCalendars;
        public LoaderData()
        {
            employees = new List<Employee>();
            tasks = new List<Task>();
            workCalendars = new List<WorkCalendar>();
        }
        internal Employee GetEmployee(long employeeId)
        {
            foreach (var employee in employees)
                if (employee.Id == employeeId)
                    return employee;
            return null;
        }
        internal WorkCalendar GetWorkCalendar(long workCalendarId)
        {
            foreach (var workCalendar in workCalendars)
                if (workCalendar.Id == workCalendarId)
                    return workCalendar;
            return null;
        }
        public void ValidateCalendars()
        {
            foreach (var wc in this.workCalendars)
                wc.Validate();
            foreach (var e in this.employees)
                e.ValidateCalendars();
        }
    }
}
