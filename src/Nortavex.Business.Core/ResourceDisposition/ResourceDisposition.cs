/*
 * Checks whether proposed changes to tasks, assignments, holidays, calendars and work-time
 * adjustments would overload employees, without saving anything. Each Validate method loads the
 * affected employees and tasks through the loader, applies the change to that in-memory copy, and
 * hands it to GetOverallocation or GetOverallocations. Those build a step function of load factors
 * per employee, where a task's factor is its assigned work divided by the employee's work time
 * over the task's span, and report the first segment above 1 or the first task whose factor cannot
 * be computed. A factory chooses between this class and a variant that accepts every change.
 */
using static Nortavex.Business.IntervalUtility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Diagnostics;

namespace Nortavex.Business.ResourceDisposition
{
    /// <summary>
    /// Representation of a timed task, that could be allocated to employees
    /// </summary>
    public struct TaskInfo
    {
        /// <summary>
        /// Zero marks a task not yet stored; ValidateTasks rejects it, while
        /// ValidateEmployeeAssignment builds a new Task when no loaded task carries the id.
        /// </summary>
        public readonly long Id;
        public readonly DateTime Start;
        public readonly DateTime End;
        public TaskInfo(long id, DateTime start, DateTime end)
        {
            Id = id;
            Start = start;
            End = end;
        }
    }

    /// <summary>
    /// Every method works on a fresh load, so the loader is the only instance state; a null result
    /// means no overallocation was found or nothing needed checking.
    /// </summary>
    public class EmployeeDisposition : IEmployeeDisposition
    {
        private IEmployeeDispositionLoader m_Loader;
        public EmployeeDisposition(IEmployeeDispositionLoader loader)
        {
            m_Loader = loader;
        }
        public IList<Overallocation> ValidateHoliday(long oldCalendarId, long newCalendarId, DateTime oldDate, DateTime newDate)
        {
            // A default new date means no holiday to check, and an unchanged date and calendar
            // cannot create a new overload.
            if (newDate == default(DateTime))
                return null;
            if ((newDate == oldDate) && (newCalendarId == oldCalendarId))
                return null;
            // The loaded calendars still hold the old holiday, so it is removed before the new one
            // is added, turning the edit into a move.
            var data = m_Loader.LoadTasksOnHoliday(newDate.Date,newCalendarId);
            foreach(var employee in data.employees)
            {
                foreach(var calendar in employee.Calendars)
                {
                    // A zero calendar id on either side applies that side to every calendar of
                    // each loaded employee.
                    if (calendar.Id == oldCalendarId || oldCalendarId == 0)
                    {
                        if (oldDate != default(DateTime))
                            calendar.RemoveHoliday(oldDate);
                    }
                    if (calendar.Id == newCalendarId || newCalendarId == 0)
                    {
                        calendar.AddHoliday(0, newDate);
                    }
                }
            }
            return GetOverallocations(data);
        }
        public IList<Overallocation> ValidateAdditionalWorkTimeUpdate(
            AssignedDateTimeInterval tOld,
            AssignedDateTimeInterval tNew)
        {
            // The load spans both intervals: an old interval from 8:00 to 12:00 and a new one from
            // 10:00 to 14:00 load 8:00 to 14:00.
            var start = tOld.Dates.Start > tNew.Dates.Start ? tNew.Dates.Start : tOld.Dates.Start;
            var end = tOld.Dates.End < tNew.Dates.End ? tNew.Dates.End : tOld.Dates.End;
            long[] employeesToInvestigate=null;
            // When both sides name an employee, only those employees are loaded; a zero on either
            // side loads everyone.
            if (tOld.EmployeeId != 0 && tNew.EmployeeId != 0)
            {
                employeesToInvestigate = new long[] { tOld.EmployeeId, tNew.EmployeeId };
            }
            var data = m_Loader.LoadEmployeeTasks(start, end, employeesToInvestigate);
            foreach (var employee in data.employees)
            {
                // A zero employee id applies that side to every loaded employee.
                if (tOld.EmployeeId == employee.Id || tOld.EmployeeId == 0)
                    employee.RemoveAdditionalWorkTime(tOld.Id);
                if (tNew.EmployeeId == employee.Id || tNew.EmployeeId == 0)
                    employee.AddAdditionalWorkTime(tNew.Id,tNew.Dates.Start,tNew.Dates.End);
                // Calendars are revalidated after the edit; GetOverallocations validates them once
                // more.
                foreach(var calendar in employee.Calendars)
                    calendar.Validate();
            }
            return GetOverallocations(data);
        }
        public IList<Overallocation> ValidateAdditionalWorkTimeDelete(AssignedDateTimeInterval t)
        {
            // A zero employee id loads everyone, and each loaded employee drops the interval by
            // its id.
            var data = m_Loader.LoadEmployeeTasks(t.Dates.Start, t.Dates.End , t.EmployeeId != 0?new long[]{t.EmployeeId}:null);
            foreach(var employee in data.employees)
            {
                employee.RemoveAdditionalWorkTime(t.Id);
                foreach (var calendar in employee.Calendars)
                    calendar.Validate();
            }
            return GetOverallocations(data);
        }
        public IList<Overallocation> ValidateWorkTimeReductionCreate(AssignedDateTimeInterval t)
        {
            // Every loaded employee receives the reduction, so with a zero employee id it applies
            // to all of them.
            var data = m_Loader.LoadEmployeeTasks(t.Dates.Start, t.Dates.End, t.EmployeeId != 0 ? new long[] { t.EmployeeId } : null);
            foreach (var employee in data.employees)
            {
                employee.AddWorkTimeReduction(t.Id, t.Dates.Start, t.Dates.End);
                foreach (var calendar in employee.Calendars)
                    calendar.Validate();
            }
            return GetOverallocations(data);
        }
        public IList<Overallocation> ValidateWorkTimeReductionUpdate(
            AssignedDateTimeInterval tOld, 
            AssignedDateTimeInterval tNew)
        {
            // As in the additional-work-time update, the load covers both intervals and a zero id
            // on either side loads and edits every employee.
            var start = tOld.Dates.Start > tNew.Dates.Start ? tNew.Dates.Start : tOld.Dates.Start;
            var end = tOld.Dates.End < tNew.Dates.End ? tNew.Dates.End : tOld.Dates.End;
            long[] employeesToInvestigate = null;
            if (tOld.EmployeeId != 0 && tNew.EmployeeId != 0)
            {
                employeesToInvestigate = new long[] { tOld.EmployeeId, tNew.EmployeeId };
            }
            var data = m_Loader.LoadEmployeeTasks(start, end, employeesToInvestigate);
            foreach (var employee in data.employees)
            {
                if (tOld.EmployeeId == employee.Id || tOld.EmployeeId == 0)
                    employee.RemoveWorkTimeReduction(tOld.Id);
                if (tNew.EmployeeId == employee.Id || tNew.EmployeeId == 0)
                    employee.AddWorkTimeReduction(tNew.Id, tNew.Dates.Start, tNew.Dates.End);
                foreach (var calendar in employee.Calendars)
                    calendar.Validate();
            }
            return GetOverallocations(data);
        }
        public Overallocation ValidateWorkCalendarAssignmentCreate(WorkCalendarAssignmentInfo calendarAssignment)
        {
            // Zero ids can still arrive through a default-constructed struct, which skips the
            // constructor check.
            if (calendarAssignment.EmployeeId == 0 || calendarAssignment.CalendarId == 0)
                throw new ArgumentException("Validation of a calendar assignment requires valid employee and calendar ids");
            LoaderData data = null;
            // Id zero marks an assignment not yet stored, so the loader fetches by employee and
            // calendar; otherwise it fetches by the stored assignment's id.
            if (calendarAssignment.Id == 0)
            {
                data = m_Loader.LoadEmployeeTasksOnCalendarNewAssignment(calendarAssignment.EmployeeId, calendarAssignment.CalendarId, calendarAssignment.Date);
            }
            else
            {
                data = m_Loader.LoadEmployeeTasksOnCalendarAssignmentChange(calendarAssignment.Date, 
                    calendarAssignment.CalendarId, calendarAssignment.Id);
            }
            // Only the first loaded employee is checked, and calendars are not revalidated here,
            // unlike in the delete path.
            if (data.employees.Count == 0) return null;
            return GetOverallocation(data.employees[0],data.tasks);
        }
        public Overallocation ValidateWorkCalendarAssignmentUpdate(WorkCalendarAssignmentInfo oldAssignment, WorkCalendarAssignmentInfo newAssignment)
        {
            // Only the new values are checked; the old assignment is not consulted.
            return ValidateWorkCalendarAssignmentCreate(newAssignment);
        }
        public Overallocation ValidateWorkCalendarAssignmentDelete(WorkCalendarAssignmentInfo assignment)
        {
            var data = m_Loader.LoadEmployeeTasksOnCalendarUnassignment(assignment.Id);
            if (data.employees.Count == 0)
                return null;
            // The assignment is removed from the in-memory employee before calendars are
            // revalidated, so the check sees the employee without it.
            data.employees[0].RemoveWorkCalendar(assignment.Id);
            data.ValidateCalendars();
            return GetOverallocation(data.employees[0], data.tasks);
        }

        public Overallocation ValidateNonWorkTime(NonWorkTimeInfo nonWorkTime)
        {
            // An empty or inverted period takes no work time away, so there is nothing to check.
            if (nonWorkTime.Start >= nonWorkTime.End)
                return null;
            if (nonWorkTime.EmployeeId == 0)
                throw new ArgumentException("Validation of non-work time requires a valid employee id");
            var data = m_Loader.LoadEmployeeTasksOnNonWorkTime(nonWorkTime);
            if (data.employees.Count == 0)
                return null;
            // An existing non-work time is removed first so the add below replaces it instead of
            // counting both versions.
            if (nonWorkTime.Id != 0)
            {
                data.employees[0].RemoveNonWorkTime(nonWorkTime.Id);
            }
            data.employees[0].AddNonWorkTime(nonWorkTime.Id, nonWorkTime.Start, nonWorkTime.End);
            return GetOverallocation(data.employees[0], data.tasks);
        }
        public Overallocation ValidateEmployeeAssignment(TaskInfo taskInfo, long employeeId, TimeSpan work)
        {
            // Zero work gives a load factor of zero, which can never overload.
            if (work == TimeSpan.Zero)
                return null;
            // A zero-duration task with work is reported straight away with factor 0, the same
            // result GetOverallocation gives when GetTaskLoadFactor throws for such a task.
            if (taskInfo.Start == taskInfo.End)
            {
                var message = new LocalizableMessage("EmployeeAllocatedToZeroDurationProjectTask", "Employee [{employee:Short}] is assigned with a non-zero bugdet to a project task with a zero duration at [{start:g}]");
                message.SetId("employee", employeeId);
                message.SetDateTime("start", taskInfo.Start);
                return new Overallocation(employeeId, taskInfo.Start, taskInfo.End, 0.0, message);
            }
            var data = m_Loader.LoadEmployeeTasks(taskInfo.Start, taskInfo.End, employeeId);
            Employee employee = null;
            // With nothing loaded for this id, the check runs against an Employee built from the
            // id alone.
            if (data.employees.Count == 0)
                employee = new Employee(employeeId);
            else
                employee = data.employees[0];
            // The loaded copy of the task takes the proposed dates and work; when none is found, a
            // new task with just this assignment joins the list.
            var task = data.tasks.FirstOrDefault(t => t.Id == taskInfo.Id);
            if (task != null)
            {
                task.Start = taskInfo.Start;
                task.End = taskInfo.End;
                task.UpdateOrAssignEmployee(employeeId, work);
            }
            else
            {
                ts.TraceEvent(TraceEventType.Verbose, 0, String.Format("Task with id {0} to be validated has not been loaded", taskInfo.Id));
                task = new Task(taskInfo.Id, taskInfo.Start, taskInfo.End);
                task.AssignEmployee(employeeId, work);
                data.tasks.Add(task);
            }
            return GetOverallocation(employee, data.tasks);
        }
        public IList<Overallocation> ValidateTask(TaskInfo task)
        {
            return ValidateTasks(new TaskInfo[] { task });
        }
        public IList<Overallocation> ValidateTasks(IEnumerable<TaskInfo> tasks)
        {
            // Null or empty input means nothing to check.
            if (tasks == null || tasks.Count() == 0)
                return null;
            var taskIds = tasks.Select(t => t.Id).ToArray();
            // Any zero id fails the whole call before anything is loaded.
            if (taskIds.Any(taskId => taskId == 0))
                throw new ArgumentException("Validation is applicable only to existing tasks");
            // One load covers the earliest start to the latest end of all given tasks.
            var start = tasks.Select(t => t.Start).Min();
            var end = tasks.Select(t => t.End).Max();
            var data = m_Loader.LoadTasks(start, end, taskIds);
            if (data.employees.Count == 0) return null;
            foreach (var taskInfo in tasks)
            {
                Task task = data.tasks.FirstOrDefault(t => t.Id == taskInfo.Id);
                // Loaded tasks take the proposed dates; tasks the load did not return are only
                // traced and play no part in the check.
                if (task != null)
                {
                    task.Start = taskInfo.Start;
                    task.End = taskInfo.End;
                }
                else
                {
                    ts.TraceEvent(TraceEventType.Verbose, 0, String.Format("Task with id {0} to be validated has not been loaded (no employee assignments)", taskInfo.Id));
                }
            }
            return GetOverallocations(data);
        }
        /// <summary>
        /// Builds the employee's load over time: for each task, the first assignment to this
        /// employee adds an interval from task start to end with its load factor. When the factor
        /// cannot be computed, the task goes to nonSchedulableTasks if a list is given, otherwise
        /// the exception reaches the caller. An ArgumentException for negative work is not caught
        /// here.
        /// </summary>
        public StepFunction<double> GetLoadFactorChanges(Employee employee, IEnumerable<Task> tasks, List<Task> nonSchedulableTasks)
        {
            var result = new StepFunctionDouble() as StepFunction<double>;
            foreach (var task in tasks)
            {
                foreach (var assignment in task.Assignments)
                    if (assignment.EmployeeId == employee.Id)
                    {
                        try
                        {
                            var loadFactor = GetTaskLoadFactor(employee, task.Start, task.End, assignment.Work);
                            result.Add(new Interval<double>(task.Start, task.End, loadFactor));
                            break;
                        }
                        catch (ResourceDispositionException)
                        {
                            if (nonSchedulableTasks != null)
                                nonSchedulableTasks.Add(task);
                            else
                                throw;
                            break;
                        }
                    }
            }
            // Intervals arrive in task order, so they are sorted before the function is returned.
            result.Sort();
            return result;
        }
        /// <summary>
        /// Walks the segments of the employee's load function and reports the first whose value
        /// exceeds 1, e.g. a task with 12 hours of work over a span holding 8 hours of work time
        /// has factor 1.5 and is reported. A task whose factor cannot be computed is reported with
        /// factor 0 and the exception's message; null means neither occurred.
        /// </summary>
        public Overallocation GetOverallocation(Employee employee, IEnumerable<Task> tasks)
        {
            Overallocation result = null;
            try
            {
                // Passing null for the list makes GetLoadFactorChanges rethrow, so the catch below
                // reports the first unschedulable task.
                var changes = GetLoadFactorChanges(employee, tasks, null);
                while(changes.HasNext)
                {
                    changes.MoveNext();
                    if(changes.Value > 1)
                    {
                        result = new Overallocation(employee.Id, changes.Date, changes.NextDate, changes.Value);
                        break;
                    }
                }
            }
            catch (ResourceDispositionException exception)
            {
                result = new Overallocation(exception.EmployeeId, exception.Start, exception.End, 0, exception.LocalizableMessage);
            }
            return result;
        }

        /// <summary>
        /// Calendars are validated once for the whole load before any employee is checked; the
        /// result is null rather than an empty list when no employee is overloaded.
        /// </summary>
        public IList<Overallocation> GetOverallocations(LoaderData data)
        {
            data.ValidateCalendars();
            var result = new List<Overallocation>();
            foreach (var employee in data.employees)
            {
                var o = GetOverallocation(employee, data.tasks);
                if (o!=null)
                    result.Add(o);
            }
            if (result.Count > 0)
                return result;
            return null;
        }
        /// <summary>
        /// Divides assigned work by the employee's work time over the span: 6 hours over a span
        /// with 8 hours of work time gives 0.75. Zero work returns 0 before the span is examined,
        /// so zero-duration tasks without work pass; negative work throws ArgumentException, and a
        /// zero-length span or one without work time throws ResourceDispositionException, which
        /// callers treat as unschedulable.
        /// </summary>
        public double GetTaskLoadFactor(Employee employee, DateTime start, DateTime end, TimeSpan work)
        {
            if (work == TimeSpan.Zero)
                return 0d;
            if(work < TimeSpan.Zero)
            {
                throw new ArgumentException("Task should have a non-negative work");
            }
            if (start == end)
            {
                throw new ResourceDispositionException(
                    "EmployeeAllocatedToZeroDurationProjectTask",
                    "Employee [{employee:Short}] is assigned with a non-zero bugdet to a project task with a zero duration at [{start:g}]",
                    employee.Id,
                    start,
                    end);
            }
            var totalwork = GetTotalWorkTime(employee, start, end);
            if (totalwork == TimeSpan.Zero)
            {
                throw new ResourceDispositionException(
                    "EmployeeAllocatedProjectTaskInNonWorkTime",
                    "Employee [{employee:Short}] is assigned with a non-zero bugdet to a project task from [{start:g}] to [{end:g}]. The task falls competely into a time interval, where the employee has no work time.",
                    employee.Id,
                    start,
                    end);
            }
            return work.TotalHours / totalwork.TotalHours;
        }

        /// <summary>
        /// Adds up calendar work time in the gaps between the employee's non-work times that
        /// overlap the range. The date list holds MinValue, each overlapping non-work start and
        /// end, then MaxValue, and is read in pairs, so each pair spans a gap; this needs those
        /// non-work times in ascending order without overlap. Example: range 8:00 to 17:00 with
        /// non-work 12:00 to 13:00 gives pairs MinValue to 12:00 and 13:00 to MaxValue, clipped to
        /// 8:00-12:00 and 13:00-17:00.
        /// </summary>
        public TimeSpan GetTotalWorkTime(Employee employee, DateTime start, DateTime end)
        {
            // An empty range, missing employee or missing calendar list has no work time.
            if (start == end || employee == null || employee.Calendars == null)
                return TimeSpan.Zero;
            var total = TimeSpan.Zero;
            if (employee.NonWorkTimes != null)
            {
                var dates = new List<DateTime>();
                dates.Add(DateTime.MinValue);
                foreach (var e in employee.NonWorkTimes)
                {
                    if (e.Start < end && e.End > start)
                    {
                        dates.Add(e.Start);
                        dates.Add(e.End);
                    }
                }
                dates.Add(DateTime.MaxValue);
                for (int i = 0; i < dates.Count; i += 2)
                {
                    var d1 = dates[i];
                    var d2 = dates[i + 1];
                    if (d1 < d2)
                    {
                        d1 = start > d1 ? start : d1;
                        d2 = end < d2 ? end : d2;
                        // Clipping can leave an empty or inverted gap, which adds nothing.
                        if (d1 < d2)
                        {
                            total = total + GetEmployeeWorkCalendarsTotalWorkTime(employee, d1, d2);
                        }
                    }
                }
            }
            else
            {
                total = GetEmployeeWorkCalendarsTotalWorkTime(employee, start, end);
            }
            return total;
        }
        /// <summary>
        /// Uses the employee's calendars alone, ignoring non-work times; a null employee has no
        /// work time.
        /// </summary>
        public TimeSpan GetEmployeeWorkCalendarsTotalWorkTime(Employee employee,DateTime start,DateTime end)
        {
            if (employee == null)
                return TimeSpan.Zero;
            return employee.GetTotalWorkTime(start,end);
        }
        /// <summary>
        /// Traces tasks named for validation that the load did not return.
        /// </summary>
        static TraceSource ts = new TraceSource("Business.Projects.ResourceDisposition");
    }
    /// <summary>
    /// Each property returns a new object built on a database loader for the current portal
    /// instance.
    /// </summary>
    public sealed class EmployeeDispositionFactory
    {
        public static IEmployeeDisposition Instance
        {
            get
            {
                // A boolean registry entry of the current instance switches overload checks on;
                // when it is false, every check is skipped and reports nothing.
                if (OblaTec.BW2Browser.Portal.CurrentInstance.RegistryEntryBoolean("2a98d733-ae5b-4530-9219-42565fc9f072"))
                    return new EmployeeDisposition(new DatabaseEmployeeDispositionLoader(OblaTec.BW2Browser.Portal.CurrentInstance));
                return new EmployeeDispositionSkipValidation();
            }
        }
        public static IEmployeeWorkload WorkloadInstance
        {
            get
            {
                return new EmployeeWorkload(new DatabaseEmployeeDispositionLoader(OblaTec.BW2Browser.Portal.CurrentInstance));
            }
        }
        public static IEmployeeWorkTime WorkTimeInstance
        {
            get
            {
                return new EmployeeWorkTime(new DatabaseEmployeeDispositionLoader(OblaTec.BW2Browser.Portal.CurrentInstance));
            }
        }
    }
    /// <summary>
    /// Accepts every change: each check returns null, which callers read as no overallocation, and
    /// the workdays method does nothing.
    /// </summary>
    public class EmployeeDispositionSkipValidation : IEmployeeDisposition
    {
        public IList<Overallocation> ValidateHoliday(long oldCalendarId, long newCalendarId, DateTime oldDate, DateTime newDate)
        {
            return null;
        }
        public Overallocation ValidateWorkCalendarAssignmentCreate(WorkCalendarAssignmentInfo calendarAssignment) { return null; }
        public Overallocation ValidateWorkCalendarAssignmentUpdate(WorkCalendarAssignmentInfo oldAssignment, WorkCalendarAssignmentInfo newAssignment) { return null; }
        public Overallocation ValidateWorkCalendarAssignmentDelete(WorkCalendarAssignmentInfo assignment) { return null; }
        public Overallocation ValidateNonWorkTime(NonWorkTimeInfo nonworktime) { return null; }
        public Overallocation ValidateEmployeeAssignment(TaskInfo task, long employeeId, TimeSpan work) { return null; }
        public IList<Overallocation> ValidateTask(TaskInfo task) { return null; }
        public IList<Overallocation> ValidateTasks(IEnumerable<TaskInfo> tasks) { return null; }
        public void ValidateWorkCalendarWorkdaysChange(long calendarId, WorkDay workDays) { }

        public IList<Overallocation> ValidateAdditionalWorkTimeUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew)
        {
            return null;
        }

        public IList<Overallocation> ValidateAdditionalWorkTimeDelete(AssignedDateTimeInterval t)
        {
            return null;
        }

        public IList<Overallocation> ValidateWorkTimeReductionCreate(AssignedDateTimeInterval t)
        {
            return null;
        }

        public IList<Overallocation> ValidateWorkTimeReductionUpdate(AssignedDateTimeInterval tOld, AssignedDateTimeInterval tNew)
        {
            return null;
        }
    }
    /// <summary>
    /// Representation of a timed non-work period that could be allocated to employee
    /// </summary>
    public struct NonWorkTimeInfo
    {
        /// <summary>
        /// Zero means a new non-work time; ValidateNonWorkTime removes an existing entry only when
        /// this is non-zero.
        /// </summary>
        public readonly long Id;
        /// <summary>
        /// Must be non-zero when passed to ValidateNonWorkTime, which throws otherwise.
        /// </summary>
        public readonly long EmployeeId;
        public readonly DateTime Start;
        public readonly DateTime End;
        public NonWorkTimeInfo(long id, long employeeId, DateTime start, DateTime end)
        {
            Id = id;
            EmployeeId = employeeId;
            Start = start;
            End = end;
        }
    }
    /// <summary>
    /// Carries an additional work time or work-time reduction for validation; Id names the entry to
    /// remove or add, and an EmployeeId of zero makes the validators load and edit every employee.
    /// </summary>
    public struct AssignedDateTimeInterval
    {
        public readonly long Id;
        public readonly long EmployeeId;
        public readonly long CalendarId;
        public readonly DateTimeInterval Dates;
        public readonly string Name;

        public AssignedDateTimeInterval(long id, long employeeId, long calendarId, DateTime start, DateTime end, string name)
        {
            Id = id;
            EmployeeId = employeeId;
            CalendarId = calendarId;
            Dates = new DateTimeInterval(start, end);
            Name = name;
        }
    }

    /// <summary>
    /// Representation of a proposed change to work calendar assignment to dispose employé resources on
    /// </summary>
    public struct WorkCalendarAssignmentInfo
    {
        public readonly long EmployeeId;
        public readonly long CalendarId;
        public readonly DateTime Date;
        public readonly long Id;
        /// <summary>
        /// Rejects zero employee or calendar ids and any date that is unset or carries a time of
        /// day, so a constructed value always holds a bare day; Id may be zero, marking a new
        /// assignment.
        /// </summary>
        public WorkCalendarAssignmentInfo(long id, long employeeId, long calendarId, DateTime date)
        {
            if (employeeId == 0 || calendarId == 0 || date == default(DateTime) || date.TimeOfDay != TimeSpan.Zero)
                throw new ArgumentException(string.Format("Invalid calendar assignment information: employee {0}, calendar {1}, date {2:yyyy-MM-dd HH:mm:ss}", employeeId, calendarId, date));
            this.Id = id;
            this.EmployeeId = employeeId;
            this.CalendarId = calendarId;
            this.Date = date;
        }
    }

    /// <summary>
    /// Filter to be used when loading employee calendars
    /// </summary>
    public struct EmployeeCalendarFilter
    {
        public readonly DateTime Start;
        public readonly DateTime End;
        public readonly IEnumerable<long> EmployeeIds;
        public readonly long CalendarId;
        /// <summary>
        /// A zero employee id becomes a null EmployeeIds, the same null the validators pass to the
        /// loader when no single employee is named.
        /// </summary>
        public EmployeeCalendarFilter(DateTime start,DateTime end,long employeeId,long calendarId)
        {
            this.Start = start;
            this.End = end;
            this.EmployeeIds = employeeId!=0?new long[]{employeeId}:null;
            this.CalendarId = calendarId;
        }
        /// <summary>
        /// Keeps the caller's sequence itself, without copying it.
        /// </summary>
        public EmployeeCalendarFilter(DateTime start, DateTime end, IEnumerable<long> employeeIds, long calendarId)
        {
            this.Start = start;
            this.End = end;
            this.EmployeeIds = employeeIds;
            this.CalendarId = calendarId;
        }
    }
}
