/*
 * Loads project tasks, the employees assigned to them and the work calendars that govern those
 * employees from the database into a LoaderData graph. The task entry points each build SQL by
 * string concatenation to select the tasks touched by some change: a task set, an employee window,
 * a holiday, a non-work time, or a calendar assignment being added, moved or removed. They parse
 * the rows with ParseEmployeeTasks, then call a LoadEmployeeCalendars overload that derives a date
 * window and employee set from those tasks and fetches calendar details, assignments and
 * exceptions in one DB script. Calendar loading ends with data.ValidateCalendars. The
 * calendar-assignment entry points then change the employee's calendar list in memory to reflect
 * the pending change, loading any calendar not yet present through LoadWorkCalendars, and validate
 * again.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;

namespace Nortavex.Business.ResourceDisposition
{
    /// <summary>
    /// Implements IEmployeeDispositionLoader on top of the portal's database. The instance keeps no
    /// per-call state: each public method builds and returns its own LoaderData.
    /// </summary>
    public class DatabaseEmployeeDispositionLoader : IEmployeeDispositionLoader
    {
        /// <summary>
        /// GUID whose item id is looked up with portal.GetItemIDbyGUID at every use and compared
        /// with ProjectTaskPersonnel_BOID to restrict which personnel rows of a task are read.
        /// </summary>
        private const string TaskEmployeeBOGuid = "b3aba05e-00d8-4de0-af97-a5c690aa9e2c";
        /// <summary>
        /// Result-set names. Each string passed to script.AddSelect is the key read back with
        /// GetTable. EmployeeCalendarsTable also appears inside a ForEach.ResultSet token in the
        /// exceptions query, so a rename has to change both places.
        /// </summary>
        private const string EmployeeTasksTable = "employeetasks";
        private const string EmployeeCalendarsTable = "employeecalendars";
        private const string WorkCalendarDetailsTable = "workcalendardetails";
        private const string WorkCalendarExceptionsTable = "workcalendarexceptions";

        //> following sql code is common to LoadEmployeeTasks and LoadEmployeeTasksOnNewCalendarAssignment which is running in 2 different transactions and needs a view (CTE)
        //> Note that by ordering by ItemWorkCalendar_DateStart LoadEmployeeTasksOnCalendarNewAssignment and LoadEmployeeTasksOnCalendarAssignmentChange only need to check for a min/max calendar assignment date
        private const string SqlCalendarAssignments = @"WITH tCalendarAssignmentsNoEndDate AS (
SELECT ItemWorkCalendar_ID, ItemWorkCalendar_WorkCalendar_ID, ItemWorkCalendar_Item_ID, ItemWorkCalendar_DateStart
, ROW_NUMBER() OVER (PARTITION BY ItemWorkCalendar_Item_ID ORDER BY ItemWorkCalendar_DateStart ASC) AS rn
FROM terpItemsWorkCalendars
)
, tCalendarAssignments AS (
SELECT tCurrent.ItemWorkCalendar_ID, tCurrent.ItemWorkCalendar_WorkCalendar_ID, tCurrent.ItemWorkCalendar_Item_ID, tCurrent.ItemWorkCalendar_DateStart
, tNext.ItemWorkCalendar_DateStart AS ItemWorkCalendar_DateEnd
FROM tCalendarAssignmentsNoEndDate tCurrent LEFT JOIN tCalendarAssignmentsNoEndDate tNext 
ON tCurrent.ItemWorkCalendar_Item_ID = tNext.ItemWorkCalendar_Item_ID AND tCurrent.rn = tNext.rn - 1
)";

        /// <summary>
        /// Static trace source shared by all instances. Warnings flag unrestricted calendar loads;
        /// verbose events report task counts and the date ranges chosen for each load.
        /// </summary>
        private static readonly TraceSource tsResourceDisposition = new TraceSource("Business.Projects.ResourceDisposition");

        /// <summary>
        /// Single point of database access. GetTable and GetTableNoCacheUpdate run one statement,
        /// while CreateDBScript batches several selects that are executed together.
        /// </summary>
        private readonly Portal portal;

        /// <summary>
        /// The portal is stored without a check, so a null portal only surfaces as a
        /// NullReferenceException on the first query.
        /// </summary>
        public DatabaseEmployeeDispositionLoader(Portal p)
        {
            this.portal = p;
        }

        // PUBLIC ------------------------------------------------------------------of //
        public LoaderData LoadEmployeeCalendars(IList<EmployeeCalendarFilter> filters)
        {
            // Public entry that runs the filter-driven calendar load into a fresh LoaderData. The
            // result therefore holds calendars, assignments and exceptions but no tasks.
            return LoadEmployeeCalendars(new LoaderData(), filters);
        }

        // INTERNALColto-------------------------------------------------------------of //
        private LoaderData LoadEmployeeCalendars(LoaderData data)
        {
            // Seeds the window with MaxValue as start and MinValue as end, so the first task
            // replaces both bounds and the window comes from data.tasks alone. With no tasks the
            // window stays inverted, nothing is loaded and data is returned unchanged.
            return LoadEmployeeCalendars(data, DateTime.MaxValue, DateTime.MinValue, null);
        }

        /// <summary>
        /// Widens [start, end] to span every loaded task and merges the task employees with
        /// employeeIds, then issues one filter with CalendarId 0, meaning no calendar restriction.
        /// Example: a start of Mon 08:00, an end of Fri 18:00 and a task running Thu to the next
        /// Tue give a window from Mon 08:00 to the next Tue.
        /// </summary>
        private LoaderData LoadEmployeeCalendars(LoaderData data, DateTime start, DateTime end, IEnumerable<long> employeeIds)
        {
            // The HashSet drops duplicates when an employee is on several tasks or also appears in
            // employeeIds.
            var allEmployeeIds = new HashSet<long>();

            // Start only moves earlier and end only moves later, so the caller's range is kept and
            // extended to cover the tasks.
            foreach (var t in data.tasks)
            {
                if (start > t.Start)
                    start = t.Start;

                if (end < t.End)
                    end = t.End;

                foreach (var a in t.Assignments)
                {
                    allEmployeeIds.Add(a.EmployeeId);
                }
            }

            // Listed employees get calendars even when they have no task in data.
            if (employeeIds != null)
            {
                foreach (var id in employeeIds)
                {
                    allEmployeeIds.Add(id);
                }
            }

            // Skips the database when the window is empty or inverted, for example with no tasks
            // and MaxValue/MinValue seeds, or when no employee is known. In that case
            // ValidateCalendars is not reached either.
            if (start < end && allEmployeeIds.Count > 0)
            {
                // The return value is not needed: the overload fills the same data instance in
                // place.
                LoadEmployeeCalendars(data, new[] { new EmployeeCalendarFilter(start, end, allEmployeeIds, 0L) });
            }

            return data;
        }

        /// <summary>
        /// Builds three selects into one DB script: calendar weekly details, employee calendar
        /// assignments and calendar exceptions. Each is restricted by the OR of all filters. The
        /// script is executed once and the results are parsed into data, which is validated and
        /// returned.
        /// </summary>
        private LoaderData LoadEmployeeCalendars(LoaderData data, IList<EmployeeCalendarFilter> filters)
        {
            if (filters == null)
            {
                filters = new List<EmployeeCalendarFilter>();

                // this could have heavy impact, a trace should be emitted
                tsResourceDisposition.TraceEvent(TraceEventType.Warning, 0, "Loading employee calendars without restrictions....");
            }

            //> fetch tasks and work calendars from database
            using (var script = portal.CreateDBScript())
            {
                // One builder serves all three statements. Each statement is handed to AddSelect
                // as a string before sb.Clear, so clearing does not affect SQL that is already
                // queued.
                var sb = new StringBuilder();

                //> work calendar details, hours per day and day per week
                sb.AppendLine("SELECT WorkCalendar_ID, WorkCalendar_HoursPerDay, WorkCalendarDetail_DayOfWeek");
                sb.AppendLine(", WorkCalendarDetail_Start1 , WorkCalendarDetail_End1, WorkCalendarDetail_Start2, WorkCalendarDetail_End2");
                sb.AppendLine(" FROM  terpWorkCalendars ");
                // The LEFT JOIN keeps calendars that have no detail rows; their detail columns
                // come back NULL, which the IS NULL branch of the WHERE lets through.
                sb.AppendLine(" LEFT JOIN terpWorkCalendarsDetails ON WorkCalendarDetail_WorkCalendar_ID = WorkCalendar_ID ");
                // Among the detail rows, only those whose BOID is the work-calendar-day object id
                // are kept.
                sb.Append(" WHERE WorkCalendarDetail_BOID IS NULL OR WorkCalendarDetail_BOID = ").Append(Constants.Organization.Objects.WorkCalendarDay.Id).AppendLine();

                // Each filter becomes one parenthesised group, and the groups are joined by OR.
                // Example with filters for calendar 5 and calendar 0: AND ((WorkCalendar_ID = 5)
                // OR (1 = 1)). Only CalendarId shapes this group, so a filter without a calendar
                // id matches every calendar.
                sb.Append("AND ((");
                for (int i = 0; i < filters.Count; i++)
                {
                    if (i > 0)
                        sb.Append(") OR (");

                    if (filters[i].CalendarId != 0)
                    {
                        sb.Append("WorkCalendar_ID = ").Append(filters[i].CalendarId);
                    }

                    else
                    {
                        sb.Append("1 = 1");
                    }
                }
                sb.Append("))");

                // Sorting by calendar id lets ParseWorkCalendarDetails group consecutive rows into
                // one WorkCalendar.
                sb.Append(" ORDER BY WorkCalendar_ID");
                

                script.AddSelect(WorkCalendarDetailsTable, sb.ToString());

                //> employee calendar assignments
                sb.Clear();
                // Prepends the tCalendarAssignments CTE. An employee's assignments are numbered by
                // start date, and each is joined to the next one, whose start becomes this row's
                // DateEnd; the latest assignment gets a NULL end. Example: starts on day 1 and day
                // 90 give the ranges day 1 to day 90 and day 90 onwards.
                sb.AppendLine(SqlCalendarAssignments);
                sb.AppendLine("SELECT ItemWorkCalendar_ID, ItemWorkCalendar_WorkCalendar_ID AS WorkCalendar_ID, ItemWorkCalendar_Item_ID, ItemWorkCalendar_DateStart, ItemWorkCalendar_DateEnd");
                sb.AppendLine("FROM tCalendarAssignments");

                // Inside a group the conditions are ANDed. found counts them so that " AND " is
                // only written between two conditions.
                sb.Append("WHERE ((");
                for (int i = 0; i < filters.Count; i++)
                {
                    if (i > 0)
                        sb.Append(") OR (");

                    int found = 0;
                    if (filters[i].CalendarId != 0)
                    {
                        sb.Append("ItemWorkCalendar_WorkCalendar_ID = ");
                        sb.Append(filters[i].CalendarId).AppendLine();
                        found++;
                    }

                    // A null EmployeeIds leaves the group unrestricted by employee. A non-null
                    // list is joined with commas into the IN list as it is.
                    if (filters[i].EmployeeIds != null)
                    {
                        if (found > 0)
                            sb.Append(" AND ");
                        sb.Append("ItemWorkCalendar_Item_ID IN (").Append(string.Join(",", filters[i].EmployeeIds)).AppendLine(")");
                        found++;
                    }

                    // Upper bound of the overlap test: the assignment must start before End. End
                    // is ignored when it is MaxValue or MinValue.
                    if (filters[i].End != DateTime.MaxValue && filters[i].End != DateTime.MinValue)
                    {
                        if (found > 0)
                            sb.Append(" AND ");
                        sb.Append("ItemWorkCalendar_DateStart < ");
                        AppendTimeStamp(sb, filters[i].End).AppendLine();
                        found++;
                    }

                    // Lower bound of the overlap test: assignments that ended before Start are
                    // dropped, and open-ended ones (NULL DateEnd) always pass. Start is ignored
                    // when it is MinValue.
                    if (filters[i].Start != DateTime.MinValue)
                    {
                        if (found > 0)
                            sb.Append(" AND ");
                        sb.Append("(ItemWorkCalendar_DateEnd IS NULL OR ItemWorkCalendar_DateEnd >= ");
                        AppendTimeStamp(sb, filters[i].Start).Append(")").AppendLine();
                        found++;
                    }

                    // A group with no condition matches everything, and because the groups are
                    // ORed, that opens the whole query.
                    if (found == 0)
                    {
                        sb.Append("1=1");
                        tsResourceDisposition.TraceEvent(TraceEventType.Information, 0, "Loading employee work calendars without restrictions....");
                    }
                }
                sb.Append("))");

                // Ascending start dates mean each employee's assignments reach AssignWorkCalendar
                // in chronological order.
                sb.AppendLine(" ORDER BY ItemWorkCalendar_DateStart ASC");
                script.AddSelect(EmployeeCalendarsTable, sb.ToString());

                //> work calendar exceptions for calendars only
                sb.Clear();
                //> holidays, additional work days, work time reductions and non-work time
                sb.AppendLine("SELECT WorkCalendarException_ID, WorkCalendarException_BOID, WorkCalendarException_WorkCalendar_ID, WorkCalendarException_Personnel_ID, WorkCalendarException_Name");
                sb.AppendLine(", WorkCalendarException_DateStart, WorkCalendarException_DateEnd");
                sb.AppendLine("FROM terpWorkCalendarsExceptions");
                // Exceptions linked to a resource are excluded. The rows that remain are global
                // (no calendar and no personnel), calendar-wide or personal.
                sb.AppendLine("WHERE WorkCalendarException_Resource_ID IS NULL");
                sb.Append("AND ((");
                for (int i = 0; i < filters.Count; i++)
                {
                    if (i > 0)
                        sb.Append(") OR (");

                    int found = 0;
                    // A calendar filter also keeps exceptions that have no calendar, so global
                    // exceptions reach the requested calendar.
                    if (filters[i].CalendarId != 0)
                    {
                        sb.Append("(WorkCalendarException_WorkCalendar_ID IS NULL OR WorkCalendarException_WorkCalendar_ID = ");
                        sb.Append(filters[i].CalendarId).AppendLine(")");
                        found++;
                    }

                    // The employee filter keeps exceptions without personnel plus those of the
                    // listed employees. With EmployeeIds holding only 0, as LoadWorkCalendars
                    // passes, this reduces to exceptions with no personnel or with personnel id 0.
                    if (filters[i].EmployeeIds != null)
                    {
                        if (found > 0)
                            sb.Append(" AND ");
                        sb.Append("(WorkCalendarException_Personnel_ID IS NULL OR WorkCalendarException_Personnel_ID IN (");
                        sb.Append(string.Join(",", filters[i].EmployeeIds)).AppendLine("))");
                        found++;
                    }
                    //> fetches exceptions for all employees assigned to the loaded calendar validity period
                    //> exceptions for employees that have their calendar reassigned will be discarded
                    else if (filters[i].CalendarId != 0)
                    {
                        if (found > 0)
                            sb.Append(" AND ");
                        // With a calendar but no employee list, the personnel ids are taken from
                        // the employeecalendars result set queued above in the same script through
                        // the ForEach token. That AddSelect must therefore stay before this one.
                        sb.Append("(WorkCalendarException_Personnel_ID IS NULL OR WorkCalendarException_Personnel_ID IN (0,[{ForEach.ResultSet.").Append(EmployeeCalendarsTable).Append(".ItemWorkCalendar_Item_ID}]))");
                        found++;
                    }

                    // Same upper bound as the assignments: the exception must start before End,
                    // unless End is MaxValue or MinValue.
                    if (filters[i].End != DateTime.MaxValue && filters[i].End != DateTime.MinValue)
                    {
                        if (found > 0)
                            sb.Append(" AND ");
                        sb.Append("WorkCalendarException_DateStart < ");
                        AppendTimeStamp(sb, filters[i].End).AppendLine();
                        found++;
                    }

                    if (filters[i].Start != DateTime.MinValue)
                    {
                        if (found > 0)
                            sb.Append(" AND ");
                        sb.Append("WorkCalendarException_DateEnd >= ");
                        // Start is truncated to midnight, so an exception that ended earlier on
                        // the filter's first day still matches. For example, a filter starting at
                        // 14:00 keeps an exception that ended at 09:00 the same day. Unlike
                        // assignments, an exception end is never treated as open.
                        AppendTimeStamp(sb, filters[i].Start.Date).AppendLine();
                        found++;
                    }

                    if (found == 0)
                    {
                        sb.Append("1=1");
                        tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Loading employee work calendars exceptions without restrictions....");
                    }
                }
                sb.Append("))");
                // Rows are ordered by calendar and then by start date, so they are added in
                // chronological order within each calendar.
                sb.Append(" ORDER BY WorkCalendarException_WorkCalendar_ID, WorkCalendarException_DateStart ASC");

                script.AddSelect(WorkCalendarExceptionsTable, sb.ToString());

                //> execute scripts and build data structures
                sb.Clear();
                // All three selects run in a single Execute; their results are then read back by
                // name.
                var rs = script.Execute();
                Table tbWorkCalendarDays = rs.GetTable(WorkCalendarDetailsTable);
                Table tbEmployeeCalendars = rs.GetTable(EmployeeCalendarsTable);
                Table tbWorkCalendarExceptions = rs.GetTable(WorkCalendarExceptionsTable);

                // The order of these calls matters. Details create the WorkCalendar objects, and
                // assignments and calendar exceptions look those objects up, throwing
                // InvalidOperationException when one is missing. Personal exceptions may add
                // employees that have no tasks.
                ParseWorkCalendarDetails(tbWorkCalendarDays, data);
                ParseEmployeeCalendarAssignments(tbEmployeeCalendars, data);
                ParseWorkCalendarExceptions(tbWorkCalendarExceptions, data);
            }

            //> validate that the loaded tasks have a valid schedule for the assigned employees and positions
            data.ValidateCalendars();

            return data;
        }

        // PUBLIC ------------------------------------------------------------------of //
        public LoaderData LoadTasks(DateTime start, DateTime end, IEnumerable<long> taskIds)
        {
            // Rejects an inverted window and unset dates. DateTime.MinValue equals
            // default(DateTime), so MinValue is rejected as well.
            if (start > end || start == default(DateTime) || end == default(DateTime))
                throw new ArgumentException(string.Format("Tasks cannot be loaded for invalid dates. start: {0:yyyy-MM-dd HH:mm} end: {1:yyyy-MM-dd HH:mm}", start, end));
            // taskIds is enumerated here and again by each string.Join below. An empty list is
            // rejected before any IN list is built.
            if (taskIds == null || taskIds.Count() == 0)
                throw new ArgumentException(string.Format("Tasks cannot be loaded for an empty list of task ids"));

            // fetches projects tasks
            var sb = new StringBuilder();

            // The first CTE yields one row per employee assigned to the given tasks. The second
            // CTE uses it only as a join, to restrict tasks to those employees.
            sb.AppendLine(@"WITH tEmployeeTasksToValidate AS (");
            sb.AppendLine(@" SELECT MIN(ProjectTask_StartDate) AS StartDate, MAX(ProjectTask_EndDate) AS EndDate, ProjectTaskPersonnel_Personnel_ID AS Personnel_ID");
            sb.AppendLine(@" FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
            sb.Append(" WHERE ProjectTask_ID IN (").Append(string.Join(",", taskIds)).AppendLine(")");
            sb.AppendLine(" GROUP BY ProjectTaskPersonnel_Personnel_ID");
            sb.AppendLine(")");
            sb.AppendLine(", tEmployeeTasks AS (");
            sb.AppendLine(" SELECT ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTaskPersonnel_Budget_Hours, ProjectTaskPersonnel_Personnel_ID");
            sb.AppendLine(" FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
            sb.AppendLine(" JOIN tEmployeeTasksToValidate ON Personnel_ID = ProjectTaskPersonnel_Personnel_ID");
            // Apart from the given tasks, an employee's other tasks are kept only when they
            // overlap [start, end), that is, they start before end and end at or after start. The
            // parenthesis closing after the start bound puts the OR at the top level, so the given
            // tasks are included whatever their dates. Example: a window of 08:00–12:00 keeps a
            // task of 11:00–15:00 but drops one of 12:00–13:00.
            sb.Append(" WHERE (ProjectTask_StartDate < ");
            AppendTimeStamp(sb, end);
            sb.Append(" AND ProjectTask_EndDate >= ");
            AppendTimeStamp(sb, start).AppendLine(") OR ProjectTask_ID IN (").Append(string.Join(",", taskIds)).AppendLine(")");
            sb.AppendLine(")");
            sb.AppendLine("SELECT * FROM tEmployeeTasks");
            sb.Append("ORDER BY ProjectTaskPersonnel_Personnel_ID, ProjectTask_StartDate ASC");
            // Rows are ordered by personnel and then by start, which is the order
            // ParseEmployeeTasks needs to group rows per employee.
            Table tbEmployeeTasks = portal.GetTable(sb.ToString());

            var data = new LoaderData();
            // Builds one Employee per personnel id and one Task per task id; the calendar load
            // below then uses their span and their employees.
            ParseEmployeeTasks(tbEmployeeTasks, data);

            // loads calendars based on the tasks assignments
            LoadEmployeeCalendars(data);

            // The count of employees here is taken after calendar loading, so it can include
            // employees added through personal exceptions.
            tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Found {0} tasks for {1} employees between {2:g} and {3:g}", data.tasks.Count, data.employees.Count, start, end);

            return data;
        }

        // PUBLIC ------------------------------------------------------------------of //
        public LoaderData LoadEmployeeTasks(DateTime start, DateTime end, long employeeId)
        {
            // Convenience overload that wraps a single employee id. An id of 0 is passed through
            // as an ordinary id.
            return LoadEmployeeTasks(start, end, new[] { employeeId });
        }

        // PUBLIC ------------------------------------------------------------------of //
        public LoaderData LoadEmployeeTasks(DateTime start, DateTime end, IEnumerable<long> employeeIds)
        {
            // Same date validation as LoadTasks; an empty employee list, however, is allowed.
            if (start > end || start == default(DateTime) || end == default(DateTime))
                throw new ArgumentException(string.Format("Employee tasks cannot be loaded for invalid dates. start: {0:yyyy-MM-dd HH:mm} end: {1:yyyy-MM-dd HH:mm}", start, end));

            // fetches projects tasks
            var sb = new StringBuilder();
            sb.AppendLine(@"WITH tEmployeeTasks AS (");
            sb.AppendLine(@" SELECT ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTaskPersonnel_Budget_Hours, ProjectTaskPersonnel_Personnel_ID");
            sb.AppendLine(@" FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
            // Restricts personnel rows to the BOID resolved from TaskEmployeeBOGuid.
            sb.Append(" WHERE ProjectTaskPersonnel_BOID = ").Append(portal.GetItemIDbyGUID(TaskEmployeeBOGuid));
            // A null or empty employeeIds adds no personnel restriction, so the tasks of every
            // employee in the window are loaded.
            if (employeeIds != null && employeeIds.Count() > 0)
                sb.Append(" AND ProjectTaskPersonnel_Personnel_ID IN (").Append(string.Join(",", employeeIds)).AppendLine(")");
            sb.Append(" AND ProjectTaskPersonnel_BOID = ").Append(portal.GetItemIDbyGUID(TaskEmployeeBOGuid));
            // The date bounds apply the same half-open overlap test as in LoadTasks: a task must
            // start before end and end at or after start.
            if (start != DateTime.MinValue)
            {
                sb.Append(" AND ProjectTask_StartDate < ");
                AppendTimeStamp(sb, end);
            }
            if (end != DateTime.MaxValue)
            {
                sb.Append(" AND ProjectTask_EndDate >= ");
                AppendTimeStamp(sb, start).AppendLine();
            }
            sb.Append(")");
            sb.AppendLine("SELECT * FROM tEmployeeTasks");
            sb.Append("ORDER BY ProjectTaskPersonnel_Personnel_ID, ProjectTask_StartDate ASC");

            // Runs as a single statement, without a DB script.
            Table tbEmployeeTasks = portal.GetTable(sb.ToString());

            var data = new LoaderData();
            // The calendar load that follows receives start, end and employeeIds. The calendar
            // window therefore covers at least the requested range, and listed employees get
            // calendars even if they have no tasks in it.
            ParseEmployeeTasks(tbEmployeeTasks, data);

            // loads calendars based on the tasks assignments
            LoadEmployeeCalendars(data, start, end, employeeIds);

            tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Found {0} tasks for employee(s) [{3}] between {1:g} and {2:g}", data.tasks.Count, start, end, employeeIds != null ? string.Join(",", employeeIds) : string.Empty);

            return data;
        }

        // PUBLIC ------------------------------------------------------------------of //
        public LoaderData LoadTasksOnHoliday(DateTime date, long calendarId)
        {
            // Only the date part is used below, so the holiday covers the whole day from midnight
            // to the next midnight.
            if (date == default(DateTime))
                throw new ArgumentException("Tasks cannot be loaded for an invalid holiday date");
            
            var data = new LoaderData();

            // Half-open day window; a task ending exactly at midnight at the start of the day
            // still overlaps it through EndDate >= start.
            var start = date.Date;
            var end = date.Date.AddDays(1);
            //> First we fetch all tasks that intersect; second we limit the employees tasks to validate as we have the date range
            using (var script = portal.CreateDBScript())
            {
                var sb = new StringBuilder();
                // The CTE is only needed for the calendar filter, so it is prepended only when
                // calendarId is set. The second statement then continues it with ",
                // tEmployeeTasks" instead of opening with WITH.
                if (calendarId != 0)
                    sb.AppendLine(SqlCalendarAssignments);

                // Step one returns a single row holding the earliest start and the latest end of
                // the tasks that touch the holiday day.
                sb.AppendLine(@"SELECT MIN(ProjectTask_StartDate) AS StartDate, MAX(ProjectTask_EndDate) AS EndDate");
                sb.AppendLine(@" FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
                // No WHERE precedes these predicates, so they extend the JOIN's ON clause; for an
                // inner join this filters rows the same way a WHERE would.
                sb.Append(" AND ProjectTaskPersonnel_BOID = ").Append(portal.GetItemIDbyGUID(TaskEmployeeBOGuid));
                sb.Append(" AND ProjectTask_StartDate < ");
                AppendTimeStamp(sb, end);
                sb.Append(" AND ProjectTask_EndDate >= ");
                AppendTimeStamp(sb, start).AppendLine();
                // The EXISTS asks for an assignment of calendarId that overlaps the task itself,
                // not the holiday day; an open-ended assignment passes the end check.
                if (calendarId != 0) //> filter tasks by calendar assignment, even if it wasn't assigned on holiday
                {
                    sb.AppendLine(" AND EXISTS (SELECT 1 FROM tCalendarAssignments WHERE ItemWorkCalendar_Item_ID = ProjectTaskPersonnel_Personnel_ID");
                    sb.Append(" AND ItemWorkCalendar_WorkCalendar_ID = ").Append(calendarId).AppendLine();
                    sb.AppendLine(" AND ItemWorkCalendar_DateStart < ProjectTask_EndDate AND (ItemWorkCalendar_DateEnd IS NULL OR ItemWorkCalendar_DateEnd > ProjectTask_StartDate))");
                }
                // Queued under the name employeetasksonholiday, which step two reads through
                // ResultSet tokens.
                script.AddSelect("employeetasksonholiday", sb.ToString());

                sb.Clear();
                if (calendarId != 0)
                {
                    sb.AppendLine(SqlCalendarAssignments);
                    sb.AppendLine(", tEmployeeTasks AS (");
                }
                else
                    sb.AppendLine("WITH tEmployeeTasks AS (");

                sb.AppendLine("SELECT ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTaskPersonnel_Budget_Hours, ProjectTaskPersonnel_Personnel_ID");
                sb.AppendLine("FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
                // Step two takes every task that overlaps the span found in step one, through
                // tokens resolved when the script runs. Neighbouring tasks of that period are
                // therefore validated too. Unlike step one, this select has no BOID restriction.
                sb.Append("WHERE ProjectTask_StartDate < [{ResultSet.employeetasksonholiday.EndDate}]");
                sb.Append(" AND ProjectTask_EndDate >= [{ResultSet.employeetasksonholiday.StartDate}]");
                if (calendarId != 0)
                {
                    sb.AppendLine(" AND EXISTS (SELECT 1 FROM tCalendarAssignments WHERE ItemWorkCalendar_Item_ID = ProjectTaskPersonnel_Personnel_ID");
                    sb.Append(" AND ItemWorkCalendar_WorkCalendar_ID = ").Append(calendarId).AppendLine();
                    sb.AppendLine(" AND ItemWorkCalendar_DateStart < ProjectTask_EndDate AND (ItemWorkCalendar_DateEnd IS NULL OR ItemWorkCalendar_DateEnd > ProjectTask_StartDate))");
                }
                sb.AppendLine(")");
                sb.AppendLine("SELECT * FROM tEmployeeTasks");
                sb.Append("ORDER BY ProjectTaskPersonnel_Personnel_ID, ProjectTask_StartDate ASC");

                script.AddSelect(EmployeeTasksTable, sb.ToString());

                // Only the task result set is read; the span row serves solely as input to the
                // second select.
                Table tb = script.Execute().GetTable(EmployeeTasksTable);
                ParseEmployeeTasks(tb, data);

                //> load calendars
                LoadEmployeeCalendars(data);
            }

            tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Found {0} tasks that intersect holiday on {1:d}", data.tasks.Count, date);

            return data;
        }

        /// <summary>
        /// Finds one employee's tasks that intersect a non-work period, widens the set to all of
        /// that employee's tasks within their combined span, and loads calendars for it.
        /// </summary>
        public LoaderData LoadEmployeeTasksOnNonWorkTime(NonWorkTimeInfo nonWorkTime)
        {
            if (nonWorkTime.Start > nonWorkTime.End || nonWorkTime.Start == default(DateTime) || nonWorkTime.End == default(DateTime))
                throw new ArgumentException(string.Format("Employee tasks cannot be loaded for invalid non-work time dates. start: {0:yyyy-MM-dd HH:mm} end: {1:yyyy-MM-dd HH:mm}", nonWorkTime.Start, nonWorkTime.End));

            var data = new LoaderData();

            //> First we fetch all tasks that intersect; second we limit the employees tasks to validate as we have the date range
            using (var script = portal.CreateDBScript())
            {
                var sb = new StringBuilder();
                // Step one: the earliest start and latest end among this employee's tasks that
                // overlap the non-work time.
                sb.AppendLine(@"SELECT MIN(ProjectTask_StartDate) AS StartDate, MAX(ProjectTask_EndDate) AS EndDate");
                sb.AppendLine(@" FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
                sb.Append(" WHERE ProjectTaskPersonnel_Personnel_ID = ").Append(nonWorkTime.EmployeeId);
                sb.Append(" AND ProjectTaskPersonnel_BOID = ").Append(portal.GetItemIDbyGUID(TaskEmployeeBOGuid));
                sb.Append(" AND ProjectTask_StartDate < ");
                AppendTimeStamp(sb, nonWorkTime.End);
                sb.Append(" AND ProjectTask_EndDate >= ");
                AppendTimeStamp(sb, nonWorkTime.Start).AppendLine();

                script.AddSelect("employeetasksonnonworktime", sb.ToString());

                sb.Clear();
                sb.AppendLine(@"WITH tEmployeeTasks AS (");
                sb.AppendLine(@" SELECT ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTaskPersonnel_Budget_Hours, ProjectTaskPersonnel_Personnel_ID");
                sb.AppendLine(@" FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
                sb.Append(" WHERE ProjectTaskPersonnel_Personnel_ID = ").Append(nonWorkTime.EmployeeId);
                sb.Append(" AND ProjectTaskPersonnel_BOID = ").Append(portal.GetItemIDbyGUID(TaskEmployeeBOGuid));
                // Step two: every task of the same employee lying within that span, read through
                // ResultSet tokens of step one in the same script.
                sb.Append(" AND ProjectTask_StartDate < [{ResultSet.employeetasksonnonworktime.EndDate}]");
                sb.Append(" AND ProjectTask_EndDate >= [{ResultSet.employeetasksonnonworktime.StartDate}]");
                sb.Append(")");
                sb.AppendLine("SELECT * FROM tEmployeeTasks");
                sb.Append("ORDER BY ProjectTaskPersonnel_Personnel_ID, ProjectTask_StartDate ASC");

                script.AddSelect(EmployeeTasksTable, sb.ToString());

                Table tb = script.Execute().GetTable(EmployeeTasksTable);
                ParseEmployeeTasks(tb, data);

                // The MaxValue/MinValue seeds let the task span alone set the calendar window.
                // With no tasks nothing is loaded, even though EmployeeId is passed.
                LoadEmployeeCalendars(data, DateTime.MaxValue, DateTime.MinValue, new[] { nonWorkTime.EmployeeId });
            }

            tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Found {0} tasks that intersect non-work time for employee {1} between {2:g} and {3:g}", data.tasks.Count, nonWorkTime.EmployeeId, nonWorkTime.Start, nonWorkTime.End);

            return data;
        }

        /// <summary>
        /// Loads the employee's tasks that a calendar assigned on date would govern, loads the
        /// calendars as stored, then adds the new assignment in memory with id 0 and validates the
        /// result.
        /// </summary>
        public LoaderData LoadEmployeeTasksOnCalendarNewAssignment(long employeeId, long calendarId, DateTime date)
        {
            if (calendarId == 0 || employeeId == 0)
                throw new ArgumentException("Assignment of a calendar to an employee requires a valid calendar id and a valid employee id");
            if (date == default(DateTime))
                throw new ArgumentException("Assignment of a calendar to an employee requires a valid date");

            //> First we fetch all tasks that intersect; second we limit the employees tasks to validate as we have the date range
            var sb = new StringBuilder();
            // The CTE provides the employee's other assignments, used to find where the new one
            // would end.
            sb.AppendLine(SqlCalendarAssignments);
            sb.AppendLine(@", tEmployeeTasks AS (");
            sb.AppendLine("SELECT ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTaskPersonnel_Budget_Hours, ProjectTaskPersonnel_Personnel_ID");
            sb.Append("FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
            sb.Append(" AND ProjectTaskPersonnel_Personnel_ID = ").Append(employeeId).AppendLine();

            //> Additional assigned work calendars should be at date and after it
            sb.Append("WHERE ProjectTask_StartDate < COALESCE((SELECT MIN(ItemWorkCalendar_DateStart) FROM tCalendarAssignments WHERE ItemWorkCalendar_Item_ID = ProjectTaskPersonnel_Personnel_ID AND ItemWorkCalendar_DateStart > ");
            // Tasks must start before the employee's next assignment after date, or before a
            // far-future timestamp when there is none, and must end at or after date. Example:
            // with assignments starting on day 10 and day 40, a new one on day 20 selects the
            // tasks overlapping day 20 up to day 40.
            AppendTimeStamp(sb, date).AppendLine("), { ts '9999-01-01 00:00:00'})"); 
            sb.Append(" AND ProjectTask_EndDate >= "); //> interesect new assigment date
            AppendTimeStamp(sb, date).AppendLine();
            sb.AppendLine(")");
            sb.AppendLine("SELECT * FROM tEmployeeTasks");
            sb.Append("ORDER BY ProjectTaskPersonnel_Personnel_ID, ProjectTask_StartDate ASC");

            Table tb = portal.GetTable(sb.ToString());

            var data = new LoaderData();
            ParseEmployeeTasks(tb, data);

            //> load calendars
            LoadEmployeeCalendars(data);

            tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Creating a new calendar assignment for employee {0} and calendar {1} on {2:g} requires {3} tasks to be validated", employeeId, calendarId, date, data.tasks.Count);

            // An empty employee list means no task is affected. Nothing is then assigned, and
            // ValidateCalendars runs on empty data.
            if (data.employees.Count > 0)
            {
                //> load in addition the exceptions into the calendar
                if (!data.workCalendars.Any(w => w.Id == calendarId))
                {
                    // Employees reach data here only through task rows and their calendar rows, so
                    // data.tasks is not empty and Min/Max over it do not throw.
                    var minStart = data.tasks.Min(t => t.Start);
                    var maxEnd = data.tasks.Max(t => t.End);

                    tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Assigned work calendar {0} should be loaded with holiday / additional work times between {1:g} and {2:g}", calendarId, minStart, maxEnd);
                    // A calendar not used by any loaded assignment is missing from data. It is
                    // loaded on its own, together with its exceptions, over the span of the tasks.
                    var additionalCalendar = LoadWorkCalendars(calendarId, minStart, maxEnd);
                    data.workCalendars.Add(additionalCalendar);
                }

                // Index 0 is the employee from the task rows: the query filtered on one personnel
                // id and ParseEmployeeTasks adds that employee first. The new assignment gets id 0
                // and starts at date.
                data.employees[0].AssignWorkCalendar(0, data.GetWorkCalendar(calendarId), date);
            }

            //> validate that the loaded tasks have a valid schedule for the assigned employees and positions
            data.ValidateCalendars();

            return data;
        }

        /// <summary>
        /// Simulates moving an existing assignment to date and possibly to a new calendar. It loads
        /// the employee's tasks in the range the move affects, rewrites the assignment in memory
        /// and validates.
        /// </summary>
        public LoaderData LoadEmployeeTasksOnCalendarAssignmentChange(DateTime date, long newCalendarId, long assignmentId)
        {
            if (assignmentId == 0 )
                throw new ArgumentException("Reassignment of a calendar to an employee requires a valid existing assignment id");
            if (date == default(DateTime))
                throw new ArgumentException("Reassignment of a calendar to an employee requires a valid date");

            //> First we fetch all tasks that intersect; second we limit the employees tasks to validate as we have the date range
            var sb = new StringBuilder();
            // Reads every assignment of the employee who owns assignmentId, with computed end
            // dates, in ascending start order.
            sb.AppendLine(SqlCalendarAssignments);
            sb.AppendLine("SELECT * FROM tCalendarAssignments WHERE ItemWorkCalendar_Item_ID = ");
            sb.Append("(SELECT ItemWorkCalendar_Item_ID FROM tCalendarAssignments WHERE ItemWorkCalendar_ID = ").Append(assignmentId).AppendLine(")");
            sb.Append(" ORDER BY ItemWorkCalendar_DateStart ASC");

            Table tb = portal.GetTableNoCacheUpdate(sb.ToString());

            // These stay 0, and assignmentDate stays MinValue, when no row carries assignmentId.
            // LoadEmployeeTasks then rejects the MinValue start with an ArgumentException.
            long calendarId = 0;
            long employeeId = 0;

            //>> determine the assignment period and previous calendar, if any
            DateTime assignmentDate = DateTime.MinValue;
            // The start dates of all the employee's assignments in ascending order, passed to
            // GetAffectedDateRangeOnCalendarAssigment.
            var assignmentDates = new List<DateTime>();
            var previousCalendarAssignment = new WorkCalendarAssignmentInfo();
            for (int i = 0; i < tb.RowCount; i++)
            {
                var assignmentDateStart = Convert.ToDateTime(tb.GetValue(i, "ItemWorkCalendar_DateStart"));
                if (Convert.ToInt64(tb.GetValue(i, "ItemWorkCalendar_ID")) == assignmentId)
                {
                    assignmentDate = assignmentDateStart;
                    calendarId = Convert.ToInt64(tb.GetValue(i, "ItemWorkCalendar_WorkCalendar_ID"));
                    employeeId = Convert.ToInt64(tb.GetValue(i, "ItemWorkCalendar_Item_ID"));

                    // When the assignment moves later, the previous assignment governs the gap it
                    // leaves, so that assignment's id, calendar and start are kept.
                    // assignmentDates.Last() is still the previous row's start, because the
                    // current row is added only after this check.
                    if (assignmentDate < date && i > 0)
                        previousCalendarAssignment = new WorkCalendarAssignmentInfo(
                            Convert.ToInt64(tb.GetValue(i - 1, "ItemWorkCalendar_ID")),
                            employeeId,
                            Convert.ToInt64(tb.GetValue(i - 1, "ItemWorkCalendar_WorkCalendar_ID")), assignmentDates.Last());
                }

                assignmentDates.Add(assignmentDateStart);
            }

            // Picks the date range whose tasks may change calendar because of the move.
            var affected = GetAffectedDateRangeOnCalendarAssigment(assignmentDate, date, assignmentDates.ToArray());
            var affectedStart = affected.Start;
            var affectedEnd = affected.End;
            tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Moving calendar assignment {0} for employee {1} and calendar{2} affects tasks between {3:g} and {4:g}", assignmentId, employeeId, calendarId, affectedStart, affectedEnd);

            //>> load tasks only between those given dates
            var data = LoadEmployeeTasks(affectedStart, affectedEnd, employeeId);

            // Tasks were loaded for employeeId alone, so index 0 is that employee.
            if (data.employees.Count > 0)
            {
                //> add the new assigned calendar, if needs to be loaded, because of holidays and exceptions, to the work calendar list
                if (!data.workCalendars.Any(w => w.Id == newCalendarId))
                {
                    tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Assigned work calendar {0} should be loaded with holiday / additional work times between {1:g} and {2:g}", calendarId, affectedStart, affectedEnd);
                    // Loads the new calendar with its exceptions over the affected range only.
                    var additionalCalendar = LoadWorkCalendars(newCalendarId, affectedStart, affectedEnd);
                    data.workCalendars.Add(additionalCalendar);
                }

                // The stored assignment is removed and added again with the same id, the new
                // calendar and the new date.
                data.employees[0].RemoveWorkCalendar(assignmentId);
                data.employees[0].AssignWorkCalendar(assignmentId, data.workCalendars.First(w => w.Id == newCalendarId), date);

                //> as we are removing an assignment on a, possible, active task we may have a valid assignment lurking before the tasks: we need to assign it 
                if (previousCalendarAssignment.Id != 0 && !data.workCalendars.Any(w => w.Id == previousCalendarAssignment.CalendarId))
                {
                    tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Previous work calendar {0} should be loaded with holiday / additional work times between {1:g} and {2:g}", previousCalendarAssignment.CalendarId, affectedStart, affectedEnd);
                    var additionalCalendar = LoadWorkCalendars(previousCalendarAssignment.CalendarId, affectedStart, affectedEnd);
                    data.workCalendars.Add(additionalCalendar);

                    // The previous assignment is applied again at its original start under its own
                    // id. This happens only when its calendar had to be loaded at this point.
                    data.employees[0].AssignWorkCalendar(previousCalendarAssignment.Id, data.workCalendars.First(w => w.Id == previousCalendarAssignment.CalendarId), previousCalendarAssignment.Date);
                }
            }

            //> validate that the loaded tasks have a valid schedule for the assigned employees and positions
            data.ValidateCalendars();

            return data;
        }

        /// <summary>
        /// Simulates deleting an assignment. It loads the tasks the assignment covered, then puts
        /// its predecessor in memory, if there is one, so those tasks fall back to it.
        /// </summary>
        public LoaderData LoadEmployeeTasksOnCalendarUnassignment(long assignmentId)
        {
            if (assignmentId == 0)
                throw new ArgumentException("Unassignment of a calendar requires a valid calendar assignment id");

            //> First we fetch all tasks that intersect; second we limit the employees tasks to validate as we have the date range
            var sb = new StringBuilder();
            sb.AppendLine(SqlCalendarAssignments);
            sb.AppendLine(@", tEmployeeTasks AS (");
            sb.AppendLine("SELECT ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTaskPersonnel_Budget_Hours, ProjectTaskPersonnel_Personnel_ID");
            sb.AppendLine("FROM terpProjectsTasks JOIN terpProjectsTasksPersonnels ON ProjectTaskPersonnel_ProjectTask_ID = ProjectTask_ID");
            // Joining the assignment being deleted supplies the employee and the start that bound
            // the affected tasks.
            sb.AppendLine("JOIN tCalendarAssignments tCalendarAssignmentToDelete ON ItemWorkCalendar_ID = ").Append(assignmentId);
            sb.AppendLine("WHERE ProjectTaskPersonnel_Personnel_ID = ItemWorkCalendar_Item_ID");
            // Affected tasks overlap the range from the deleted assignment's start to the
            // employee's next later start, or to a far-future timestamp when there is none.
            sb.AppendLine("AND ProjectTask_StartDate < COALESCE((SELECT MIN(tCalendarAssignmentsOther.ItemWorkCalendar_DateStart)");
            sb.AppendLine("FROM tCalendarAssignments tCalendarAssignmentsOther WHERE tCalendarAssignmentsOther.ItemWorkCalendar_Item_ID = ProjectTaskPersonnel_Personnel_ID");
            sb.AppendLine(" AND tCalendarAssignmentsOther.ItemWorkCalendar_DateStart > tCalendarAssignmentToDelete.ItemWorkCalendar_DateStart), { ts '9999-01-01 00:00:00'})");
            sb.AppendLine("AND ProjectTask_EndDate >= tCalendarAssignmentToDelete.ItemWorkCalendar_DateStart");
            sb.AppendLine(")");
            sb.AppendLine("SELECT * FROM tEmployeeTasks");
            sb.Append("ORDER BY ProjectTaskPersonnel_Personnel_ID, ProjectTask_StartDate ASC");
            
            Table tb = portal.GetTable(sb.ToString());

            var data = new LoaderData();
            ParseEmployeeTasks(tb, data);

            //> load calendars
            LoadEmployeeCalendars(data);

            if (data.employees.Count > 0)
            {
                //> As we are removing an assignment on a, possible, active task we may have a valid assignment lurking before the tasks: we need to assign it 
                sb.Clear();
                // Looks up the assignment whose computed end equals the deleted one's start, which
                // is its immediate predecessor for the same employee.
                sb.AppendLine(SqlCalendarAssignments);
                sb.AppendLine("SELECT tCalendarAssignmentOther.ItemWorkCalendar_WorkCalendar_ID, tCalendarAssignmentOther.ItemWorkCalendar_DateStart");
                sb.AppendLine(" FROM tCalendarAssignments tCalendarAssignmentToDelete");
                sb.AppendLine("JOIN tCalendarAssignments tCalendarAssignmentOther ON tCalendarAssignmentOther.ItemWorkCalendar_Item_ID = tCalendarAssignmentToDelete.ItemWorkCalendar_Item_ID");
                sb.AppendLine("WHERE tCalendarAssignmentOther.ItemWorkCalendar_DateEnd = tCalendarAssignmentToDelete.ItemWorkCalendar_DateStart");
                sb.Append("AND tCalendarAssignmentToDelete.ItemWorkCalendar_ID = ").Append(assignmentId);
                Table tbResultSet = portal.GetTableNoCacheUpdate(sb.ToString());

                // No row means the deleted assignment was the employee's first, and nothing is
                // added.
                if (tbResultSet.RowCount > 0)
                {
                    long previousCalendarId = Convert.ToInt64(tbResultSet.GetValue(0, "ItemWorkCalendar_WorkCalendar_ID"));

                    if (!data.workCalendars.Any(w => w.Id == previousCalendarId))
                    {
                        DateTime assignmentDate = Convert.ToDateTime(tbResultSet.GetValue(0, "ItemWorkCalendar_DateStart"));

                        // Employees come only from task rows here, so data.tasks is not empty and
                        // Min/Max do not throw.
                        var affectedStart = data.tasks.Min(t => t.Start);
                        var affectedEnd = data.tasks.Max(t => t.End);

                        tsResourceDisposition.TraceEvent(TraceEventType.Verbose, 0, "Previous work calendar {0} should be loaded with holiday / additional work times between {1:g} and {2:g}", previousCalendarId, affectedStart, affectedEnd);
                        var additionalCalendar = LoadWorkCalendars(previousCalendarId, affectedStart, affectedEnd);
                        data.workCalendars.Add(additionalCalendar);

                        // The predecessor is assigned in memory with id 0 at its own start, and
                        // only when its calendar was not already loaded.
                        data.employees[0].AssignWorkCalendar(0, data.workCalendars.First(w => w.Id == previousCalendarId), assignmentDate);
                    }
                }
            }
            //> validate that the loaded tasks have a valid schedule for the assigned employees and positions
            data.ValidateCalendars();

            return data;
        }

        /// <summary>
        /// value is the assignment's current start, x the requested start, and values the
        /// employee's assignment starts in ascending order. The returned range runs from the
        /// earlier to the later of value and x. It is widened to the next assignment boundary when
        /// the move passes over other assignments.
        /// </summary>
        private DateTimeInterval GetAffectedDateRangeOnCalendarAssigment(DateTime value, DateTime x, DateTime[] values)
        {
            DateTime start;
            DateTime end;

            // Moving later: counts the starts strictly between value and x and stops at the first
            // start at or after x. Example: starts [d1, d60, d120], value d1, x d90. d60 counts
            // and the loop stops at d120, giving d1 to d120. Without d60 the range stays d1 to
            // d90.
            if (value < x)
            {
                start = value;
                end = x;
                int moveCount = 0;
                int i = 0;
                for (; i < values.Length; i++)
                {
                    if (values[i] > value)
                    {
                        if (values[i] >= x)
                            break;

                        moveCount++;
                    }
                }
                // When the loop runs out without finding a start at or after x, end becomes
                // MaxValue.
                if (moveCount > 0)
                {
                    if (i < values.Length)
                        end = values[i];
                    else
                        end = DateTime.MaxValue;
                }
            }
            else
            {
                // Moving earlier: counts the starts after x up to value itself. If any were
                // counted, end becomes the start following value, or MaxValue if value is the last
                // one. Example: [d1, d60, d120, d180], value d120, x d30. d60 counts, the loop
                // stops at i=2 and end is d180. Starts at or before x, such as d1, are skipped.
                start = x;
                end = value;
                int moveCount = 0;
                int i = 0;
                for (; i < values.Length; i++)
                {
                    if (values[i] > x)
                    {
                        if (values[i] == value)
                            break;

                        moveCount++;
                    }
                }

                if (moveCount > 0)
                {
                    if (i < values.Length - 1)
                        end = values[i + 1];
                    else
                        end = DateTime.MaxValue;
                }
            }

            return new DateTimeInterval(start, end);
        }

        // INTERNALColto-------------------------------------------------------------of //
        private WorkCalendar LoadWorkCalendars(long calendarId, DateTime start, DateTime end)
        {
            // Loads a single calendar, with its details and exceptions over [start, end], through
            // a throw-away LoaderData. EmployeeIds {0} limits assignment rows to personnel id 0
            // and exceptions to those with no personnel or personnel id 0.
            var data = LoadEmployeeCalendars(new[] { new EmployeeCalendarFilter(start, end, new[] { 0L }, calendarId) });
            // The first loaded calendar is taken as the result; with no calendar loaded, the
            // indexing throws ArgumentOutOfRangeException.
            return data.workCalendars[0];
        }

        // INTERNALColto-------------------------------------------------------------of //
        private void ParseWorkCalendarDetails(Table tbWorkCalendarDays, LoaderData data)
        {
            // Turns rows sorted by calendar id into one WorkCalendar per id: the hours per day
            // from the first row of the id, and one WorkDay per row that has working times.
            if (tbWorkCalendarDays != null && tbWorkCalendarDays.RowCount > 0)
            {
                // currentId 0 means no calendar has started yet. A change of WorkCalendar_ID
                // closes the running calendar with the days gathered so far.
                long currentId = 0;
                decimal hoursPerDay = 0;
                var dayArray = new List<WorkDay>();
                var workTimeArray = new List<TimeSpan>();
                for (int i = 0; i < tbWorkCalendarDays.RowCount; i++)
                {
                    long id = Convert.ToInt64(tbWorkCalendarDays.GetValue(i, "WorkCalendar_ID"));
                    if (currentId != id)
                    {
                        if (currentId != 0)
                        {
                            // ctor save
                            data.workCalendars.Add(new WorkCalendar(currentId, hoursPerDay, dayArray));
                            dayArray.Clear();
                        }
                        currentId = id;
                        hoursPerDay = Convert.ToDecimal(tbWorkCalendarDays.GetValue(i, "WorkCalendar_HoursPerDay"));
                    }

                    // update
                    workTimeArray.Clear();
                    // Each of the two shifts is added as a start/end pair of times of day when its
                    // start is set. A day therefore gets 0, 2 or 4 entries.
                    if (tbWorkCalendarDays.GetValueAsDateTime(i, "WorkCalendarDetail_Start1") != DateTime.MinValue)
                    {
                        workTimeArray.Add(tbWorkCalendarDays.GetValueAsDateTime(i, "WorkCalendarDetail_Start1").TimeOfDay);
                        workTimeArray.Add(tbWorkCalendarDays.GetValueAsDateTime(i, "WorkCalendarDetail_End1").TimeOfDay);
                    }
                    if (tbWorkCalendarDays.GetValueAsDateTime(i, "WorkCalendarDetail_Start2") != DateTime.MinValue)
                    {
                        workTimeArray.Add(tbWorkCalendarDays.GetValueAsDateTime(i, "WorkCalendarDetail_Start2").TimeOfDay);
                        workTimeArray.Add(tbWorkCalendarDays.GetValueAsDateTime(i, "WorkCalendarDetail_End2").TimeOfDay);
                    }

                    // an object of 0 work time is a day off
                    if (workTimeArray.Count > 0)
                    {
                        int dayNum = tbWorkCalendarDays.GetValueAsInt32(i, "WorkCalendarDetail_DayOfWeek");
                        // The modulo maps 7 to 0, which is DayOfWeek.Sunday, and leaves 1–6 as
                        // Monday–Saturday.
                        dayNum = dayNum % 7; // day 7 is sunday

                        // ToArray copies the times, so clearing workTimeArray on the next row does
                        // not affect this WorkDay.
                        dayArray.Add(new WorkDay((DayOfWeek)dayNum, workTimeArray.ToArray()));
                    }
                }

                // ctor save
                if (currentId != 0)
                {
                    // The last calendar is closed after the loop, since no change of id follows
                    // it.
                    data.workCalendars.Add(new WorkCalendar(currentId, hoursPerDay, dayArray));
                }
            }
        }

        // INTERNALColto-------------------------------------------------------------of //
        private void ParseWorkCalendarExceptions(Table tbWorkCalendarExceptions, LoaderData data)
        {
            // Routes each row by its ids. A personnel id makes it a personal exception; otherwise
            // a calendar id attaches it to that calendar; otherwise it is applied to every loaded
            // calendar.
            if (tbWorkCalendarExceptions != null)
            {
                for (int i = 0; i < tbWorkCalendarExceptions.RowCount; i++)
                {
                    long id = Convert.ToInt64(tbWorkCalendarExceptions.GetValue(i, "WorkCalendarException_ID"));
                    long boId = Convert.ToInt64(tbWorkCalendarExceptions.GetValue(i, "WorkCalendarException_BOID"));
                    long calendarId = Convert.ToInt64(tbWorkCalendarExceptions.GetValue(i, "WorkCalendarException_WorkCalendar_ID"));
                    long employeeId = Convert.ToInt64(tbWorkCalendarExceptions.GetValue(i, "WorkCalendarException_Personnel_ID"));
                    DateTime start = Convert.ToDateTime(tbWorkCalendarExceptions.GetValue(i, "WorkCalendarException_DateStart"));
                    DateTime end = Convert.ToDateTime(tbWorkCalendarExceptions.GetValue(i, "WorkCalendarException_DateEnd"));
                    string name = Convert.ToString(tbWorkCalendarExceptions.GetValue(i, "WorkCalendarException_Name"));

                    if (employeeId != 0)
                    {
                        AddEmployeeCalendarException(data, employeeId, id, boId, start, end, name);
                    }
                    else if (calendarId != 0)
                    {
                        AddWorkCalendarException(data, calendarId, id, boId, start, end, name);
                    }
                    else
                    {
                        // Global exceptions reach only calendars already in data.workCalendars,
                        // which is why details are parsed before exceptions.
                        foreach (var wc in data.workCalendars)
                        {
                            AddWorkCalendarException(data, wc.Id, id, boId, start, end, name);
                        }
                    }
                }
            }
        }

        // INTERNALColto-------------------------------------------------------------of //
        private void AddWorkCalendarException(LoaderData data, long calendarId, long exceptionId, long exceptionBoid, DateTime start, DateTime end, string name)
        {
            // Throws when the calendar is not loaded, naming the exception's kind through the
            // portal cache.
            var cal = data.GetWorkCalendar(calendarId);
            if (cal == null)
                throw new InvalidOperationException(string.Format("A calendar exception {0} ({1}, id={2}) has been loaded for a not loaded or a non-existing calendar {3}", name, portal.Cache.GetItemTextMedium(exceptionBoid), exceptionId, calendarId));
            AddWorkCalendarException(cal, exceptionId, exceptionBoid, start, end, name);

            //> also search the employee calendars
            foreach (var emp in data.employees)
            {
                // The exception is also applied to every calendar in each employee's Calendars
                // that has the same id.
                foreach (var calendar in emp.Calendars)
                {
                    if (calendar.Id == calendarId)
                    {
                        AddWorkCalendarException(calendar, exceptionId, exceptionBoid, start, end, name);
                    }
                }
            }
        }

        // INTERNALColto-------------------------------------------------------------of //
        private void AddWorkCalendarException(WorkCalendar workCalendar, long exceptionId, long exceptionBoid, DateTime start, DateTime end, string name)
        {
            // Holidays keep only the date of start and ignore end. Additional work time and
            // reductions keep their exact start and end. Any other BOID throws.
            if (exceptionBoid == Constants.Organization.Objects.Holiday.Id)
            {
                workCalendar.AddHoliday(exceptionId, start.Date, name);
            }
            else if (exceptionBoid == Constants.Organization.Objects.AdditionWorkTime.Id)
            {
                workCalendar.AddAdditionalWorkTime(exceptionId, start, end, name);
            }
            else if (exceptionBoid == Constants.Organization.Objects.WorkTimeReduction.Id)
            {
                workCalendar.AddWorkTimeReduction(exceptionId, start, end, name);
            }
            else
            {
                //other cases are allocation and holiday that should not be found at this level
                throw new ArgumentException(string.Format("Calendar exception with boid {0} cannot be added to a calendar", exceptionBoid));
            }
        }
        
        // INTERNALColto-------------------------------------------------------------of //
        private void AddEmployeeCalendarException(LoaderData data, long employeeId, long exceptionId, long exceptionBoid, DateTime start, DateTime end, string name)
        {
            // Creates the employee when unknown, so a personal exception can add an employee with
            // no tasks or assignments.
            var emp = data.employees.FirstOrDefault(x => x.Id == employeeId);
            if (emp == null)
            {
                emp = new Employee(employeeId);
                data.employees.Add(emp);
            }

            if (exceptionBoid == Constants.Organization.Objects.AdditionWorkTime.Id)
            {
                emp.AddAdditionalWorkTime(exceptionId, start, end, name);
            }
            else if (exceptionBoid == Constants.Organization.Objects.WorkTimeReduction.Id)
            {
                emp.AddWorkTimeReduction(exceptionId, start, end, name);
            }
            else if (exceptionBoid == Constants.Organization.Objects.Absence.Id)
            {
                // An absence becomes non-work time. Holidays are rejected at employee level, while
                // calendars reject absences.
                emp.AddNonWorkTime(exceptionId, start, end, name);
            }
            else
            {
                //other cases are allocation and holiday that should not be found at this level
                throw new ArgumentException(string.Format("Calendar exception with boid {0} cannot be added to an employee calendar", exceptionBoid));
            }
        }

        // INTERNALColto-------------------------------------------------------------of //
        private void ParseEmployeeTasks(Table tbEmployeeTasks, LoaderData data)
        {
            // Tasks are deduplicated by id, since a task with several employees appears once per
            // personnel row.
            var tasks = new Dictionary<long, Task>();
            if (tbEmployeeTasks != null)
            {
                Employee emp = null;
                for (int i = 0; i < tbEmployeeTasks.RowCount; i++)
                {
                    long employeeId = Convert.ToInt64(tbEmployeeTasks.GetValue(i, "ProjectTaskPersonnel_Personnel_ID"));
                    long taskId = Convert.ToInt64(tbEmployeeTasks.GetValue(i, "ProjectTask_ID"));
                    // Rows come sorted by personnel id, so a new Employee is created only when the
                    // id differs from the previous row's. An unsorted table would add the same
                    // employee more than once.
                    if (emp == null || emp.Id != employeeId)
                    {
                        emp = new Employee(employeeId);
                        data.employees.Add(emp);
                    }

                    Task task = null;
                    if (tasks.ContainsKey(taskId))
                    {
                        task = tasks[taskId];
                    }
                    else
                    {
                        DateTime start = Convert.ToDateTime(tbEmployeeTasks.GetValue(i, "ProjectTask_StartDate"));
                        DateTime end = Convert.ToDateTime(tbEmployeeTasks.GetValue(i, "ProjectTask_EndDate"));

                        task = new Task(taskId, start, end);
                        tasks.Add(taskId, task);
                        data.tasks.Add(task);
                    }

                    decimal assignedHours = Convert.ToDecimal(tbEmployeeTasks.GetValue(i, "ProjectTaskPersonnel_Budget_Hours"));

                    // Budget hours become a TimeSpan; 7.5 gives 7:30. Each row adds one employee
                    // assignment to the task.
                    task.AssignEmployee(emp.Id, TimeSpan.FromHours((double)assignedHours));
                }
            }
        }

        // INTERNALColto-------------------------------------------------------------of //
        private void ParseEmployeeCalendarAssignments(Table tbEmployeeCalendars, LoaderData data)
        {
            // Attaches each assignment row to its employee, creating the employee when it is not
            // yet in data.
            if (tbEmployeeCalendars != null)
            {
                for (int i = 0; i < tbEmployeeCalendars.RowCount; i++)
                {
                    long id = Convert.ToInt64(tbEmployeeCalendars.GetValue(i, "ItemWorkCalendar_ID"));
                    long calendarId = Convert.ToInt64(tbEmployeeCalendars.GetValue(i, "WorkCalendar_ID"));
                    long employeeId = Convert.ToInt64(tbEmployeeCalendars.GetValue(i, "ItemWorkCalendar_Item_ID"));

                    // Employees that have assignments but no loaded task are added here.
                    var emp = data.GetEmployee(employeeId);
                    if (emp == null)
                    {
                        emp = new Employee(employeeId);
                        data.employees.Add(emp);
                    }

                    // The calendar must already have been parsed from the details result set of
                    // the same script; otherwise an InvalidOperationException is thrown.
                    var cal = data.GetWorkCalendar(calendarId);
                    if (cal == null)
                        throw new InvalidOperationException(string.Format("An work calendar assignment for employee has been loaded for a not loaded or a non-existing work calendar {0}", calendarId));

                    DateTime start = Convert.ToDateTime(tbEmployeeCalendars.GetValue(i, "ItemWorkCalendar_DateStart"));
                    emp.AssignWorkCalendar(id, cal, start);
                }
            }
        }

        // UTILITIES ---------------------------------------------------------------of //
        private StringBuilder AppendTimeStamp(StringBuilder sb, DateTime date)
        {
            // Writes an ODBC timestamp escape with whole seconds, so fractional seconds are
            // dropped. It returns the builder so that Append or AppendLine calls can be chained.
            return sb.Append("{ ts '").Append(date.ToString("yyyy-MM-dd HH:mm:ss")).Append("' }");
        }
    }
}
