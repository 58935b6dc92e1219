/*
 * Answers workload questions for one employee over a time range from a single set of loaded tasks,
 * employees and calendars. Load fetches that set through the loader and keeps it in a field, so it
 * must run before any other method, and each query reads the same data. Each query builds a fresh
 * EmployeeDisposition to turn task assignments into a load-factor step function, then buckets it
 * into fixed-length slots from start to end. Tasks whose load factor cannot be computed are
 * handled apart: spread over their wall-clock duration, or placed whole in one slot when their
 * duration is zero.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;

namespace Nortavex.Business.ResourceDisposition
{
    public class EmployeeWorkload : IEmployeeWorkload
    {
        IEmployeeDispositionLoader m_Loader;
        public EmployeeWorkload(IEmployeeDispositionLoader loader)
        {
            m_Loader = loader;
        }
        static TraceSource ts = new TraceSource("Business.Projects.ResourceDisposition");

        /// <summary>
        /// Set only by Load and null until then, so every query depends on Load having run first.
        /// </summary>
        LoaderData data;

        public void Load(DateTime start, DateTime end, IEnumerable<long> employeeIds)
        {
            data = m_Loader.LoadEmployeeTasks(start, end, employeeIds);
        }

        /// <summary>
        /// With includeAbsences true, the employee's non-work times are cut out of the calendar
        /// time; with false, only the work calendars count.
        /// </summary>
        public TimeSpan GetTotalWorkTime(DateTime start, DateTime end, long employeeId, bool includeAbsences)
        {
            var d = new EmployeeDisposition(m_Loader);
            var e = data.GetEmployee(employeeId);
            return includeAbsences ? d.GetTotalWorkTime(e, start, end) : d.GetEmployeeWorkCalendarsTotalWorkTime(e, start, end);
        }
        public TimeSpan[] GetTotalPlannedTimes(DateTime start, DateTime end, TimeSpan step, long employeeId)
        {
            var disposition = new EmployeeDisposition(m_Loader);
            var employee = data.GetEmployee(employeeId);
            // An unknown employee id yields an empty array rather than one entry per slot.
            if (employee == null)
                return new TimeSpan[0];
            var nonSchedulableTasks = new List<Task>();
            // Tasks whose load factor throws (zero duration, or no work time in their span) are
            // collected in nonSchedulableTasks instead of failing the whole call.
            var changes = disposition.GetLoadFactorChanges(employee, data.tasks, nonSchedulableTasks);
            // Each piece between t1 and t2 is worth the employee's work time there times its load
            // factor, e.g. factor 0.5 over a piece holding 8 hours of work time gives 4 hours; the
            // pieces in one slot are summed by ticks.
            var bag = Nortavex.Business.IntervalUtility.Aggregate(start, end, step, changes,
                (x) => new TimeSpan(x.Sum(y => y.Ticks)),
                (t1, t2, x) => TimeSpan.FromTicks((long)((disposition.GetTotalWorkTime(employee,t1,t2).Ticks) * x)));
            if (nonSchedulableTasks.Count > 0)
            {
                // Positive-length non-schedulable tasks get a factor of assigned work over
                // wall-clock duration, since their calendar work time gives no usable factor: 10
                // hours over a 20-hour task gives 0.5, so a 4-hour piece adds 2 hours.
                changes = new Nortavex.Business.IntervalUtility.StepFunctionDouble();
                foreach (var task in nonSchedulableTasks.Where(t => t.Start < t.End))
                {
                    foreach (var assignment in task.Assignments)
                    {
                        if (assignment.EmployeeId == employee.Id)
                        {
                            changes.Add(new IntervalUtility.Interval<double>(task.Start, task.End, (double)assignment.Work.Ticks / (task.End - task.Start).Ticks));
                            // Only the employee's first assignment on a task counts, as in
                            // GetLoadFactorChanges.
                            break;
                        }
                    }
                }
                changes.Sort();
                var d1 = IntervalUtility.Aggregate(start, end, step, changes,
                    (x) => new TimeSpan(x.Sum(y => y.Ticks)),
                    (t1, t2, x) => TimeSpan.FromTicks((long)((t2 - t1).Ticks * x)));
                // d1 is built from the same start, end and step as bag, so the slots line up index
                // by index.
                for (int i = 0; i < d1.Count; i++)
                    bag[i] += d1[i];
                //now add zeroduration non-schedulable tasks:
                foreach (var task in nonSchedulableTasks.Where(t => t.Start == t.End))
                {
                    // The task joined the list through this employee's assignment, so First finds
                    // one; the whole work goes into the slot holding the task's start, e.g.
                    // midnight start, one-day step and a task at 10:00 on the third day give index
                    // 2.
                    var work = task.Assignments.First(a => a.EmployeeId == employeeId).Work;
                    int index = (int)((task.Start - start).Ticks / step.Ticks);
                    // Instants before start, or past the last slot, are dropped.
                    if (index >= 0 && index < bag.Count)
                        bag[index] += work;
                }
            }
            return bag.ToArray();
        }
        public double[] GetMaxLoadFactors(DateTime start, DateTime end, TimeSpan step, long employeeId)
        {
            var disposition = new EmployeeDisposition(m_Loader);
            var employee = data.GetEmployee(employeeId);
            var nonSchedulableTasks = new List<Task>();
            var changes = disposition.GetLoadFactorChanges(employee, data.tasks, nonSchedulableTasks);
            // Each slot holds the highest load factor reached inside it; the pieces keep their
            // factor unchanged.
            var bag = Nortavex.Business.IntervalUtility.Aggregate(start, end, step, changes,
                (x) => x.Max(),
                (t1, t2, x) => x);
            if (nonSchedulableTasks.Count > 0)
            {
                // Every non-schedulable task marks the slots it touches with Double.MaxValue, so
                // they exceed any computed factor.
                foreach (var task in nonSchedulableTasks)
                {
                    // With a one-day step, a task from one day before start to midway through the
                    // second day gives index -1 and index2 1, so slots 0 and 1 are marked.
                    int index = (int)((task.Start - start).Ticks / step.Ticks);
                    int index2 = (int)((task.End - start).Ticks / step.Ticks);
                    // Slots run from the task's start slot to its end slot, both included, cut off
                    // at the first and last slot.
                    if (index<bag.Count && (index >= 0 || task.End > start))
                    {
                        for(var j=Math.Max(index, 0);j<=index2 && j<bag.Count;j++)
                            bag[j] = Double.MaxValue;
                    }
                }
            }
            return bag.ToArray();
        }

        /// <summary>
        /// The employee must be among those passed to Load, since the lookup reads only the loaded
        /// data.
        /// </summary>
        public decimal GetHoursPerDay(DateTime reportedDay, long employeeId)
        {
            var emp = data.GetEmployee(employeeId);
            return emp.GetHoursPerDay(reportedDay);
        }
    }
}
