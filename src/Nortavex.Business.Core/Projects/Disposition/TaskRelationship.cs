using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Projects.Disposition
{
	/// <summary>
	/// A list of separate trees. Lookups go through the trees in order and stop at the first match.
	/// </summary>
	public class Forest // само да подредя задачите по желание
	{
		public List<Tree> forest;
		public Forest()
		{
			forest = new List<Tree>();
		}
		public TaskInfo FindTask(long id) // Търсене на информация за задачата по ID
		{
			return FindTreeNode(id).Data;
		}
		public void DeleteTask(long taskId) // Изтриване на задачата
		{
			foreach (Tree item in forest)
			{
				item.DeleteNode(taskId);
			}
		}
		/// <summary>
		/// Id 0 means "no task", so it returns null without an error. Any other id that is not
		/// found throws.
		/// </summary>
		public TreeNode FindTreeNode(long id) // Търсене на възела по задачата
		{
			TreeNode s = null;
			foreach (Tree item in forest)
			{
				s = item.FindNode(id);
				if (s != null) break;
			}

			if (id != 0 && s == null)
				throw new InvalidOperationException(String.Format("Cannot find a tree node for id {0}. The task or sub-project has not been loaded", id));

			return s;
		}

		public TreeNode FindParentNode(long id) // Търсене на родителски възел
		{
			TreeNode s = null;
			foreach (Tree item in forest)
			{
				s = item.FindParentNode(id);
				if (s != null) break;
			}

			return s;
		}
		public TreeNode InsertRoot(TaskInfo t) //нова задача в структурата - корен на дърво
		{
			TreeNode tn = null;
			Tree t1 = new Tree();
			tn = new TreeNode(t);
			t1.SetRoot(tn);
			forest.Add(t1);
			return tn;
		}
		/// <summary>
		/// A task whose parent is not in the forest makes FindTreeNode throw. When the parent is
		/// found, the parent's node is returned, not the new child's.
		/// </summary>
		public TreeNode InsertTask(TaskInfo t) //нова задача в структурата - добавяне на задача
		{
			TreeNode tn = null;
			if (t.ParentTaskId == 0)
				tn = InsertRoot(t);

			else // Търси възела в който да се вмъкне
			{
				tn = FindTreeNode(t.ParentTaskId);
				if (tn != null)
					tn.AddChild(t);
			}
			return tn;
		}
		/// <summary>
		/// Returns only the direct children of the first node that matches, not deeper levels.
		/// Returns an empty list when the task is not found.
		/// </summary>
		public List<TreeNode> FindDescendants(TaskInfo task) // Търсене на наследници
		{
			List<TreeNode> tn = new List<TreeNode>();
			
			foreach (Tree tt in forest)
			{
				TreeNode n = tt.FindNode(task.UniqueId.Id);
				if (n != null)
				{
					tn.AddRange(n.Children);
					break;
				}
			}

			return tn;
		}

		public void UpdateSum(List<TaskInfo> updateSumTasks)
		{
			foreach (Tree item in forest)
			{
				item.UpdateSum(updateSumTasks);
			}
		}
		public bool CheckDependentTasks()
		{
			bool flag = true;
			foreach (Tree item in forest)
			{
				flag = item.CheckDependentTasks();
				if (!flag) break;
			}
			return flag;
		}
		private Tree FindTreeWithNode(long id)
		{
			foreach (Tree item in forest)
			{
				if (item.FindNode(id) != null) return item;
			}
			return null;
		}
		/// <summary>
		/// A cycle exists when the new predecessor already sits below the task in its own tree. For
		/// example, C below B below A, and A set to depend on C, makes a cycle.
		/// </summary>
		public bool CheckCycles(TaskInfo task)
		{
			var tree = FindTreeWithNode(task.UniqueId.Id);
			var node = FindTreeNode(task.UniqueId.Id);
			return tree.FindNode(task.DependsUponTaskId, node) != null;
		}
	}

	public class Tree
	{
		public TreeNode root;
		public void SetRoot(TreeNode treeNode) // Задаване на корена
		{
			root = treeNode;
		}
		/// <summary>
		/// With no start node the root is checked first. With a start node only its subtree is
		/// searched, never the start node itself.
		/// </summary>
		public TreeNode FindNode(long id, TreeNode treeNode = null) // Търсене на възела
		{
			TreeNode s = null;
			if (treeNode == null)
			{
				treeNode = root;
				if (treeNode.Data.UniqueId.Id == id)  return treeNode; // Ако id е равно на корена на дървото връща корена
			}

			foreach (var item in treeNode.Children) // Обхождане на децата
			{
				if (item.Data.UniqueId.Id == id) return item; // Ако id е равно на децата връща децата
				s = FindNode(id, item); // Ако id е равно на децата на децата връща децата на децата, намира се нов корен
				if (s != null) break;
			}
			
			return s;
		}
		public TreeNode FindParentNode(long id, TreeNode treeNode = null) // Търсене на родителски възел
		{
			TreeNode s = null;
			if(treeNode == null) treeNode = root;

			foreach (var item in treeNode.Children)
			{
				if (item.Data.UniqueId.Id == id)
				{
					s = treeNode;
					break;
				}
				s = FindParentNode(id, item);
				if (s != null) break; // Ако id е равно на id на родителски възел връща родителския възел, намира се нов корен
			}
			return s;
		}
		/// <summary>
		/// Only leaf nodes that are not roots are removed. A node with children, or a root, stays
		/// where it is.
		/// </summary>
		public void DeleteNode(long id) // Изтриване на възел
		{
			TreeNode tn = FindParentNode(id);
			if (tn != null)
			{
				TreeNode tn1 = tn.Children.Find(x => x.Data.UniqueId.Id == id); // Търси възел с подадено id в неговите деца
				if (tn1.Children.Count == 0) tn.Children.Remove(tn1); // Ако бройката на децата е равно на 0 изтрива го в childrens
			}
		}
		/// <summary>
		/// Sets each parent to the earliest child start and the latest child end, and records every
		/// changed parent. A default DateTime means "no date" and is skipped as a minimum. For
		/// example, children 1–3 and 2–5 give the parent 1–5.
		/// </summary>
		public MinMaxDate UpdateSum(List<TaskInfo> updateSumTasks, TreeNode t=null) // Обнова на сумата 
		{
			if (t == null) t = root;
			MinMaxDate dt=new MinMaxDate();
			dt.min = new DateTime();
			dt.max = new DateTime();
			if (t.Children.Count != 0)
			{
				foreach (var item in t.Children)
				{
					var d = UpdateSum(updateSumTasks, item);
					if (dt.min == new DateTime() || (dt.min > d.min && d.min !=new DateTime())) dt.min = d.min;

					if (dt.max == new DateTime() || dt.max < d.max) dt.max = d.max;
				}
				if (t.Data.Start != dt.min || t.Data.End != dt.max)
				{
					var info = t.Data;
					info.Start = dt.min;
					info.End = dt.max;
					t.Data = info;
					updateSumTasks.Add(t.Data);
				}
			}
			else
			{
				// A leaf subproject has its dates cleared to default, so it does not stretch its
				// parent.
				if (t.Data.IsSubproject)
				{
					if (t.Data.Start != new DateTime() && t.Data.End != new DateTime())
					{
						t.Data.Start = new DateTime();
						t.Data.End = new DateTime();
						updateSumTasks.Add(t.Data);
					}
				}
				dt.min = t.Data.Start;
				dt.max = t.Data.End;
			}

			return dt;
		}
		/// <summary>
		/// The results of the recursive calls are discarded, so only the root's direct children
		/// affect the result.
		/// </summary>
		public bool CheckDependentTasks(TreeNode t=null)
		{
			bool flag = true;
			if (t == null) t = root;
			if (t.Children.Count != 0)
			{
				int index = 0;
				while (flag && index<t.Children.Count)
				{
					if (t.Children[index].Data.Start < t.Data.End)
					{
						flag=false;
					}
					CheckDependentTasks(t.Children[index]);
					index++;
				}
			}
			return flag;
		}
	}

	/// <summary>
	/// Възел на дърво с проект, задача, под-задача
    /// Нека неговите деца да бъдат като всевъзможни под-задачи отнасящи се до нея
	/// </summary>
	public class TreeNode
	{
		/// <summary>
		/// Задача или проект
		/// </summary>
		public TaskInfo Data { get; set; }

		/// <summary>
		/// Список на подчинените на задачата или подчинени на проекта
		/// </summary>
		public List<TreeNode> Children { get; set; }

		public TreeNode(TaskInfo data)
		{
			Data = data;
			Children = new List<TreeNode>();
		}

		public TreeNode(TaskInfo data, List<TreeNode> children)
		{
			Data = data;
			Children = children;
		}

		/// <summary>
		/// Добавя подчинен възел
		/// </summary>
		public TreeNode AddChild(TaskInfo child)
		{
			var node = new TreeNode(child);
			Children.Add(node);
			return node;
		}

		public List<TreeNode> AddChildren(List<TaskInfo> children)
		{
			var childrenNodes = new List<TreeNode>();
			foreach (var child in children)
			{
				childrenNodes.Add(AddChild(child));
			}
			return childrenNodes;
		}
	}

	/// <summary>
	/// Keeps two forests over the same TaskInfo objects: parent–child links for summary dates, and
	/// predecessor–successor links for moving tasks. Loading happens once, on the first call, for
	/// the ids given then.
	/// </summary>
	public class TaskDisposition : ITaskDisposition
	{
		#region Private Data

		private long			m_ProjectId;
		private Project			m_Project;
		private ITaskDispositionLoader	m_Loader;
		private List<TaskInfo>	m_Tasks;
		private List<TaskInfo>	m_SumTasks;
		private Forest			m_ForestSubTasks;
		private Forest			m_ForestDepTasks;
		private bool			m_dataLoaded;
		#endregion

		#region Public Properties

		/// <summary>
		/// Кореспондираме колко време са дистанцирани две последователни задачи.
		/// Ако сме установили тяхната дистанция тя става фиксирана. Ако преместим едната, преместваме и втората с всички последващи, 
		/// така че дистанцията да останее същата.
		/// </summary>
		public bool PreserveDistanceBetweenTasks { get; set; }

		#endregion

		#region Constructor
		public TaskDisposition(long projectId, ITaskDispositionLoader loader)
		{
			m_ProjectId = projectId;
			m_Loader	= loader;
			m_Tasks		= new List<TaskInfo>();
			m_SumTasks	= new List<TaskInfo>();
			m_ForestDepTasks = new Forest();
			m_ForestSubTasks = new Forest();
			m_dataLoaded = false;
		}
		#endregion

		#region ITaskDisposition Members
		private void LoadData(IEnumerable<long> taskIds)
		{
			if (m_dataLoaded) return;
			m_Loader.LoadData(m_ProjectId, taskIds);
			m_Project = m_Loader.LoadProject();
			GenerateForest(m_Loader.LoadTasks().ToList());
			m_dataLoaded = true;
		}
		public Forest GetForestSubTasks()
		{
			return m_ForestSubTasks;
		}

		public Forest GetForestDepTasks()
		{
			return m_ForestDepTasks;
		}
		/// <summary>
		/// Only leaves of the sub-task forest join the dependency forest, so summary tasks are
		/// never moved as successors. A leaf whose predecessor is not a loaded leaf is left out.
		/// </summary>
		private void GenerateForest(List<TaskInfo> taskList)
		{
			var rootTasks = taskList.FindAll(x => x.ParentTaskId == 0); // Всички корени с ID-та
			List<TreeNode> roots = new List<TreeNode>();
			foreach (var item in rootTasks)
			{
				roots.Add(m_ForestSubTasks.InsertRoot(item));
			} // Добавя ги в структурата - Корен
			var leaves = new List<TaskInfo>(); // Празен списък за листа
			while(roots.Count!=0) // Докато има корен до дъно на дървото
			{
				var rootChildren = new List<TreeNode>(); // Списък на децата на корена
				foreach (var root in roots)
				{
					var children = root.AddChildren(taskList.FindAll(x => x.ParentTaskId == root.Data.UniqueId.Id)); // подчинените задачи на корена
					if (children.Count == 0)
					{
						leaves.Add(root.Data); // Ако нямат деца сложи ги в листа
					}
					else
					{
						rootChildren.AddRange(children); 
					}
				}
				roots = rootChildren;
			}
			rootTasks = leaves.FindAll(x => x.DependsUponTaskId == 0); // Търсим кои от децата не зависят от задача от друго дърво(Насочени ациклични графи)
			roots = new List<TreeNode>();
			foreach (var item in rootTasks)
			{
				roots.Add(m_ForestDepTasks.InsertRoot(item)); // Добавяме ги в структурата като Корен
			}
			while (roots.Count != 0) // Докато има корен
			{
				var Children = new List<TreeNode>(); // Празен списък на възли
				foreach (var root in roots) // Обхождаме корена
				{
					var children = root.AddChildren(leaves.FindAll(x => x.DependsUponTaskId == root.Data.UniqueId.Id)); // Създаваме децата като берем на обхождания корен
					if (children.Count != 0) Children.AddRange(children); // Добавяме децата в списъка на възлите 
				}
				roots = Children; // Оправяне на децата като нови корени, пак се обхожда докато не стигнем до края на дървото и децата стават празни
			}
			
		}
		/// <summary>
		/// Добавя нова задача към разпределението.
		/// </summary>
		public void AddTask(TaskInfo task)
		{
			// The new task has no id yet, so its parent and predecessor are loaded instead.
			LoadData(new [] {task.ParentTaskId, task.DependsUponTaskId});
			ChangeTask(task, null);
		}

		/// <summary>
		/// Сменя задачата в разпределението.
		/// </summary>
		public void ChangeTask(TaskInfo task)
		{
			LoadData(new [] {task.UniqueId.Id, task.DependsUponTaskId});
			m_Tasks = new List<TaskInfo>();
			m_SumTasks = new List<TaskInfo>();
			ChangeTask(task,null);
			UpdateSummaryTasks(task.UniqueId.Id);
		}

		/// <summary>
		/// Called with a null treeNode for the task being edited, and with the successor's node for
		/// each successor moved by the recursion. Only the first call checks the predecessor and
		/// cycles.
		/// </summary>
		public void ChangeTask(TaskInfo task, TreeNode treeNode)
		{
			CheckProjectStartEnd(task);
			if (treeNode == null)
			{
				CheckAncestorStartEnd(task);
				if (task.UniqueId.Id != 0) CheckCycles(task);
				treeNode = m_ForestDepTasks.FindTreeNode(task.UniqueId.Id);
			}
			m_Tasks.Add(task);
			var timeSpan = TimeSpan.Zero;
			if (treeNode != null)
			{
				// With PreserveDistanceBetweenTasks set, every successor moves by as much as this
				// task's end moved. For example, an end that is 2 days later moves each successor
				// 2 days.
				if (PreserveDistanceBetweenTasks)
				    timeSpan = task.End - treeNode.Data.End;
				treeNode.Data.Update(task);
			}
			else
			{
				m_ForestSubTasks.InsertTask(task);
			}
			if (task.UniqueId.Id != 0) // Смени задачата, която зависи от нея
			{
				IList<TreeNode> children;
				if (treeNode == null)
				{
					children = m_ForestDepTasks.FindDescendants(task);
				}
				else
				{
					children = treeNode.Children;
				}
				if (children != null)
				{
					foreach (var childTreeNode in children)
					{
						if (childTreeNode.Data.Start < task.End 
							|| timeSpan != TimeSpan.Zero)
						{
							// Without a fixed distance, a successor moves just far enough to start
							// when this task ends. For example, an end of 10:00 and a successor
							// start of 8:00 give a delta of 2 hours.
							var delta = timeSpan != TimeSpan.Zero ? timeSpan : (task.End - childTreeNode.Data.Start);
							ChangeTask(new TaskInfo(childTreeNode.Data.UniqueId, childTreeNode.Data.Start.Add(delta), childTreeNode.Data.End.Add(delta), childTreeNode.Data.DependsUponTaskId, childTreeNode.Data.ParentTaskId, childTreeNode.Data.IsSubproject), childTreeNode);
						}
					}
				}
			}
		}

		/// <summary>
		/// Removes the node from its old parent only after adding it to the new one. Moving it to a
		/// root (parentId 0) detaches it without adding it anywhere.
		/// </summary>
		public void ChangeTaskParent(long taskId, long parentId)
		{
			LoadData(new [] {taskId});
			var node = m_ForestSubTasks.FindTreeNode(taskId);
			var tn = m_ForestSubTasks.FindParentNode(taskId);
			var tn1 = m_ForestSubTasks.FindTreeNode(parentId);
			if(tn1!=null)
			    tn1.Children.Add(node);
			if (tn != null)
				tn.Children.Remove(node);
			UpdateSummaryTasks(0);
		}
		/// <summary>
		/// Променя списъка задачи в разпределеното дърво
		/// </summary>
		public void FixChanges()
		{
			foreach (var item in m_Tasks)
			{
				var treeNode = m_ForestDepTasks.FindTreeNode(item.UniqueId.Id);
				if (treeNode != null) treeNode.Data.Update(item);

				treeNode = m_ForestSubTasks.FindTreeNode(item.UniqueId.Id);
				if (treeNode != null) treeNode.Data = item;
			}
		}
		/// <summary>
		/// Проверява дали задачата попада в рамките на проекта
		/// </summary>
		private void CheckProjectStartEnd(TaskInfo task)
		{
			if (m_Project.End < task.End || m_Project.Start > task.Start)
			{
				throw new TaskDispositionException("ProjectTaskOusideProjectDates", "Start [{start:g}] or end [{end:g}] of the task are outside of the project dates", task.UniqueId, task.Start, task.End);
			}
		}

		private void CheckAncestorStartEnd(TaskInfo task)
		{
			if (task.DependsUponTaskId != 0)
			{
				TaskInfo prevTask = m_ForestDepTasks.FindTask(task.DependsUponTaskId);
				if (prevTask != null && prevTask.End > task.Start)
				{
					var e = new TaskDispositionException("ProjectTaskDependencyDateViolation", "Project task starts on [{start:g}] before the task it depends on ends on [{previousTaskEnd:g}]", task.UniqueId, task.Start, task.End);
					e.LocalizableMessage.SetDateTime("previousTaskEnd", prevTask.End);
					throw e;
				}
			}
		}
		private void CheckCycles(TaskInfo task)
		{
			if (m_ForestDepTasks.CheckCycles(task)) // Проверява за цикли
			{
				throw new TaskDispositionException(null, "There is a cycle in project task dependencies!");
			}
		}
		public void DeleteTask(long taskId)
		{
			LoadData(new [] {taskId});
			m_ForestSubTasks.DeleteTask(taskId);
			m_ForestDepTasks.DeleteTask(taskId);
			UpdateSummaryTasks(taskId);
		}

		/// <summary>
		/// Обновява задачите обобщеници
		/// </summary>
		public void UpdateSummaryTasks(long taskId)
		{
			LoadData(new [] {taskId});
			m_ForestSubTasks.UpdateSum(m_SumTasks);

		}
		/// <summary>
		/// Проверява дали задачите са правилно подредени
		/// </summary>
		public bool CheckDependentTasks(bool fixDates)
		{
			return m_ForestDepTasks.CheckDependentTasks();
		}
		/// <summary>
		/// Дава списък на задачите, чиито дати са променени.
		/// </summary>
		public IEnumerable<TaskInfo> GetDateChanges()
		{
			return m_Tasks; 
		}
		/// <summary>
		/// Дава списък на обобщаващите задачи, чиито дати са променени.
		/// </summary>
		public IEnumerable<TaskInfo> GetSumChanges()
		{
			return m_SumTasks;
		}
		/// <summary>
		/// Комбинира промените по датите и по обобщаващите задачи
		/// </summary>
		public IEnumerable<TaskInfo> GetAllChanges()
		{
			List<TaskInfo> ret = new List<TaskInfo> ();
			ret.AddRange(m_Tasks);
			ret.AddRange(m_SumTasks);
			return ret;
		}
		/// <summary>
		/// Връща списъка на задачите, които зависят от дадената
		/// </summary>
		public List<TaskInfo> FindDescendants(TaskInfo task)
		{
			LoadData(new[] {task.UniqueId.Id });
			var nodes = m_ForestDepTasks.FindDescendants(task);
			var tasks = new List<TaskInfo>();
			foreach (var item in nodes)
			{
				tasks.Add(item.Data);
			}
			return tasks;
		}
		#endregion
		
	}
}
