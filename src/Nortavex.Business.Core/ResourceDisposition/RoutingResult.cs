/*
 * Describes which employees work on a task and how much work each one puts in. A Task holds its
 * period and a list of per-employee assignments, filled through its two assign methods.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.ResourceDisposition
{
    public struct EmployeeToTaskAssignment
    {
        public readonly long EmployeeId;
        public readonly TimeSpan Work;
        public EmployeeToTaskAssignment(long employeeId, TimeSpan work)
        {
            EmployeeId = employeeId;
            Work = work;
        }
    }
    public class Task
    {
        public long Id { get; set; }
        public DateTime Start { get; set; }
        public DateTime End { get; set; }
        private List<EmployeeToTaskAssignment> m_Assignments;
        public IEnumerable<EmployeeToTaskAssignment> Assignments { get { return m_Assignments; } }
        public Task(long id, DateTime start, DateTime end)
        {
            Id = id;
            Start = start;
            End = end;
            m_Assignments = new List<EmployeeToTaskAssignment>();
        }
        /// <summary>
        /// Appends without checking, so one employee can end up with several entries.
        /// </summary>
        public void AssignEmployee(long employeeId, TimeSpan work)
        {
            m_Assignments.Add(new EmployeeToTaskAssignment(employeeId, work));
        }
        public void UpdateOrAssignEmployee(long employeeId, TimeSpan work)
        {
            // Assignments are structs, so the matching slot is overwritten with a new value
            // instead of being changed in place. Only the first match is replaced, and an employee
            // with no entry is appended.
            for (int i = 0; i < m_Assignments.Count; ++i)
            {
                if (m_Assignments[i].EmployeeId == employeeId)
                {
                    m_Assignments[i] = new EmployeeToTaskAssignment(employeeId, work);
                    return;
                }
            }
            m_Assignments.Add(new EmployeeToTaskAssignment(employeeId, work));
        }
    }
}
