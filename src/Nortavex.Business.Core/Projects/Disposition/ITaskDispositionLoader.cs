/*
 * LoadData takes a project id and task ids; LoadProject and LoadTasks take no arguments.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Projects.Disposition
{
    public interface ITaskDispositionLoader
    {
        void LoadData(long projectId, IEnumerable<long> taskIds);
        Project LoadProject();
        IList<TaskInfo> LoadTasks();
    }
}
