/*
 * Edits a set of tasks (add, change, delete, reparent, refresh summaries), checks dependent tasks
 * while optionally adjusting dates, and reports changed tasks as date, sum or all changes.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Projects.Disposition
{
    public interface ITaskDisposition
    {
        void AddTask(TaskInfo task);
        void ChangeTask(TaskInfo task);
        void DeleteTask(long taskId);
        void ChangeTaskParent(long taskId, long parentId);
        void UpdateSummaryTasks(long taskId);
        bool CheckDependentTasks(bool fixDates);
        bool PreserveDistanceBetweenTasks { get; set; }

        IEnumerable<TaskInfo> GetDateChanges();
        IEnumerable<TaskInfo> GetSumChanges();
        IEnumerable<TaskInfo> GetAllChanges();
    }
}
