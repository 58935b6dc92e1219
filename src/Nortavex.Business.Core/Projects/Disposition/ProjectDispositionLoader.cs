/*
 * Reads one project and all of its tasks from the terpProjects and terpProjectsTasks tables in a
 * single batched GetTables call, and turns them into a Project and a list of TaskInfo records.
 * LoadData has to run first: until then LoadProject returns null and LoadTasks returns an empty
 * list. Each task row carries its previous-task (dependency) id, its parent id and a subproject
 * flag, which callers use to arrange tasks.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Projects.Disposition
{
    internal class ProjectDispositionLoader : ITaskDispositionLoader
    {
        #region Private Data
        private Portal m_Portal;
        private Project project;
        /// <summary>
        /// Filled by LoadData and handed out as this same list. Every call to LoadData appends, so
        /// loading twice yields each task twice.
        /// </summary>
        private IList<TaskInfo> tasks = new List<TaskInfo>();
        #endregion

        #region Constructor
        public ProjectDispositionLoader(Portal p)
        {
            m_Portal = p;
        }
        #endregion

        #region Public Methods
        public void LoadData(long projectId, IEnumerable<long> taskIds)
        {
            string[] sql = new[]{
				@"SELECT Project_ID, Project_BOID, Project_DateStart, Project_DateEnd FROM terpProjects WHERE Project_ID = " + projectId,
				@"SELECT ProjectTask_ID, ProjectTask_BOID, ProjectTask_StartDate, ProjectTask_EndDate, ProjectTask_Previous_ProjectTask_ID, ProjectTask_Parent_ProjectTask_ID FROM terpProjectsTasks WHERE ProjectTask_Project_ID = " + projectId
			};

            // tables[0] is read as the project query and tables[1] as the task query, matching the
            // order of the sql array.
            Table[] tables = m_Portal.GetTables(sql);
            // A missing project throws before any field is set, so no partial data is kept.
            if (tables[0].RowCount == 0)
                throw new InvalidOperationException("Project with id=" + projectId + "not found!");

            // GetValue without a row index reads the first row. The dates are cast straight to
            // DateTime rather than converted, as the task dates are.
            project = new Project(new ItemUniqueId(Convert.ToInt64(tables[0].GetValue("Project_ID")), Convert.ToInt64(tables[0].GetValue("Project_BOID"))),
                    (DateTime)tables[0].GetValue("Project_DateStart"), (DateTime)tables[0].GetValue("Project_DateEnd"));

            for (int i = 0; i < tables[1].RowCount; i++)
            {
                var t = tables[1];
                // IsSubproject is true only when the task's BOID maps, through the current
                // portal's configuration, to one fixed GUID string.
                tasks.Add(new TaskInfo(
                    new ItemUniqueId(Convert.ToInt64(t.GetValue(i, "ProjectTask_ID")), Convert.ToInt64(t.GetValue(i, "ProjectTask_BOID"))),
                    Convert.ToDateTime(t.GetValue(i, "ProjectTask_StartDate")), Convert.ToDateTime(t.GetValue(i, "ProjectTask_EndDate")),
                    Convert.ToInt64(t.GetValue(i, "ProjectTask_Previous_ProjectTask_ID")), Convert.ToInt64(t.GetValue(i, "ProjectTask_Parent_ProjectTask_ID")),
                    Portal.CurrentInstance.ConfigurationInfo.GetGUIDFromID(Convert.ToInt64(t.GetValue(i, "ProjectTask_BOID"))).CompareTo("35d57a62-5a05-4d02-8e3d-84d21c016c66") == 0 ? true : false
                ));
            }
        }

        public Project LoadProject()
        {
            return project;
        }

        public IList<TaskInfo> LoadTasks()
        {
            return tasks;
        }
        #endregion
    }

    public class Project
    {
        #region Public Properties
        public readonly ItemUniqueId UniqueId;
        public readonly DateTime Start;
        public readonly DateTime End;
        #endregion

        #region Constructor
        public Project(ItemUniqueId uniqueId, DateTime start, DateTime end)
        {
            UniqueId = uniqueId;
            Start = start;
            End = end;
        }
        #endregion
    }

    public class TaskInfo
    {
        #region Public Properties
        public readonly ItemUniqueId UniqueId;
        public DateTime Start;
        public DateTime End;
        public long DependsUponTaskId;
        public long ParentTaskId;
        public bool IsSubproject;
        #endregion

        #region Constructor
        public TaskInfo(ItemUniqueId uniqueId, DateTime start, DateTime end, long dependsUponTaskId, long parentTaskId, bool isSubproject)
        {
            UniqueId = uniqueId;
            Start = start;
            End = end;
            DependsUponTaskId = dependsUponTaskId;
            ParentTaskId = parentTaskId;
            IsSubproject = isSubproject;
        }

        /// <summary>
        /// Copies each field of t, including the readonly UniqueId, which only a constructor can
        /// set.
        /// </summary>
        public TaskInfo(TaskInfo t)
        {
            UniqueId = t.UniqueId;
            Start = t.Start;
            End = t.End;
            DependsUponTaskId = t.DependsUponTaskId;
            ParentTaskId = t.ParentTaskId;
            IsSubproject = t.IsSubproject;
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Takes dates, dependency and parent from t but keeps this task's own UniqueId and
        /// IsSubproject.
        /// </summary>
        public void Update(TaskInfo t)
        {
            Start = t.Start;
            End = t.End;
            DependsUponTaskId = t.DependsUponTaskId;
            ParentTaskId = t.ParentTaskId;
        }
        #endregion
    }
}
