/*
 * Loads a project and the tasks needed to order it by dependency. With no task ids, every task of
 * the project is read. With ids, one database script counts the project's tasks and, from 25 up,
 * reads only the tasks linked to the given ones through their previous-task chain. Tasks come back
 * with parent id 0 and IsSubproject false, so only the dependency link is carried. LoadData must
 * run before LoadProject and LoadTasks.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Projects.Disposition
{
	/// <summary>
	/// Получавет всичко от базата лежи необходимо, за да може задачите в проекта да бъдат подредени
	/// </summary>
	internal class TaskDependencyDispositionLoader : ITaskDispositionLoader
	{
		#region Private Data

		private Portal		 m_Portal;
		private Project		 project;
		private IList<TaskInfo> tasks = new List<TaskInfo>();

		#endregion

		#region Constructor

		public TaskDependencyDispositionLoader(Portal p)
		{
			m_Portal=p;
		}

		#endregion

		#region Public Methods

		public void LoadData(long projectId, IEnumerable<long> taskIds)
		{
			// Zero is rejected before any query runs.
			if (projectId == 0) throw new ArgumentException("projectId");

			// A null or empty id list takes the full load, which also keeps the IN list of the
			// narrowed query from being empty.
			var tables = taskIds != null && taskIds.Any()
				? LoadTables(projectId, taskIds)
				: LoadTables(projectId)
			;
			// These names match the AddSelect keys, and both branches of the narrowed script fill
			// "projecttasks".
			var tProject = tables.GetTable("project");
			var tProjectTasks = tables.GetTable("projecttasks");

			if (tProject.RowCount == 0) throw new InvalidOperationException("Project with id=" + projectId + "not found!");
			project = new Project(new ItemUniqueId(Convert.ToInt64(tProject.GetValue("Project_ID")), Convert.ToInt64(tProject.GetValue("Project_BOID"))),
				(DateTime)tProject.GetValue("Project_DateStart"), (DateTime)tProject.GetValue("Project_DateEnd"));

			// Each call appends to tasks, so a second LoadData adds the rows again.
			for (int i = 0; i < tProjectTasks.RowCount; i++)
			{
				tasks.Add(new TaskInfo(
					new ItemUniqueId(Convert.ToInt64(tProjectTasks.GetValue(i, "ProjectTask_ID")), Convert.ToInt64(tProjectTasks.GetValue(i, "ProjectTask_BOID"))),
					Convert.ToDateTime(tProjectTasks.GetValue(i, "ProjectTask_StartDate")), Convert.ToDateTime(tProjectTasks.GetValue(i, "ProjectTask_EndDate")),
					Convert.ToInt64(tProjectTasks.GetValue(i, "ProjectTask_Previous_ProjectTask_ID")),
                    0,
                    false)); 
			}
		}

        private ResultSet LoadTables(long projectId)
        {
            var sqlProject = String.Format(
@"SELECT Project_ID, Project_BOID, Project_DateStart, Project_DateEnd
FROM terpProjects WHERE Project_ID = {0}", projectId);
            var sqlProjectTasks = String.Format(
@"SELECT ProjectTask_ID, ProjectTask_BOID
, ProjectTask_Previous_ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate 
FROM terpProjectsTasks WHERE ProjectTask_Project_ID = {0}", projectId);
            // Both selects run in one script, so project and tasks come from a single Execute
            // call.
            using (var scr = m_Portal.CreateDBScript())
            {
                scr.AutomaticCacheUpdate = false;
                scr.AddSelect("project", sqlProject);
                scr.AddSelect("projecttasks", sqlProjectTasks);
                return scr.Execute();

            }
        }

		private ResultSet LoadTables(long projectId, IEnumerable<long> taskIds)
		{
			// TaskCount counts every task of the project and drives the script's IF below.
			var sqlProject = String.Format(
@"SELECT Project_ID, Project_BOID, Project_DateStart, Project_DateEnd
, (SELECT COUNT(*) FROM terpProjectsTasks WHERE ProjectTask_Project_ID = {0}) AS TaskCount
FROM terpProjects WHERE Project_ID = {1}", projectId, projectId);

			// Descendants follow tasks whose previous-task id points into the set, ancestors
			// follow previous-task ids backwards, and the UNION drops duplicates. Example: C
			// depends on B and B on A, with ids {B}: descendants are {B, C}, ancestors are {B, A},
			// and the result is {A, B, C}. A task in an unrelated chain is left out.
			var sqlProjectTasks = String.Empty
+ @"WITH tSelfAndDescendants AS (
SELECT ProjectTask_ID, ProjectTask_Previous_ProjectTask_ID
FROM terpProjectsTasks WHERE ProjectTask_ID IN (" + string.Join(",", taskIds) + @")

UNION ALL

SELECT terpProjectsTasks.ProjectTask_ID, terpProjectsTasks.ProjectTask_Previous_ProjectTask_ID
FROM tSelfAndDescendants JOIN terpProjectsTasks ON terpProjectsTasks.ProjectTask_Previous_ProjectTask_ID = tSelfAndDescendants.ProjectTask_ID
)
, tSelfAndAncestors AS (
SELECT ProjectTask_ID, ProjectTask_Previous_ProjectTask_ID
FROM terpProjectsTasks WHERE ProjectTask_ID IN (" + string.Join(",", taskIds) + @")

UNION ALL

SELECT terpProjectsTasks.ProjectTask_ID, terpProjectsTasks.ProjectTask_Previous_ProjectTask_ID 
FROM terpProjectsTasks JOIN tSelfAndAncestors ON terpProjectsTasks.ProjectTask_ID = tSelfAndAncestors.ProjectTask_Previous_ProjectTask_ID
)
, tTasks AS (
SELECT ProjectTask_ID FROM tSelfAndDescendants
UNION 
SELECT ProjectTask_ID FROM tSelfAndAncestors
)
SELECT ProjectTask_ID, ProjectTask_BOID, ProjectTask_Previous_ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate 
FROM terpProjectsTasks
WHERE EXISTS (SELECT 1 FROM tTasks WHERE tTasks.ProjectTask_ID = terpProjectsTasks.ProjectTask_ID)";

			var sqlProjectTasksFull = String.Format(
@"SELECT ProjectTask_ID, ProjectTask_BOID
, ProjectTask_Previous_ProjectTask_ID, ProjectTask_StartDate, ProjectTask_EndDate 
FROM terpProjectsTasks WHERE ProjectTask_Project_ID = {0}", projectId);

			using (var scr = m_Portal.CreateDBScript())
			{
				scr.AutomaticCacheUpdate = false;
				scr.AddSelect("project", sqlProject);
				// Evaluated inside the script on the project result: with 25 or more tasks the
				// narrowed select runs, otherwise the full one, so a 10-task project loads all 10
				// tasks even for one id.
				scr.AddIf(OblaTec.BW2Global.DBCondition.CompareValue, "[{ResultSet.project.TaskCount}]>=25");
				scr.AddSelect("projecttasks", sqlProjectTasks);
				scr.AddElse();
				scr.AddSelect("projecttasks", sqlProjectTasksFull);
				scr.AddEndIf();
				return scr.Execute();
				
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
}
