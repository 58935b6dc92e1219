namespace Nortavex.Controls.Gantt
{
	/// <summary>
	/// The numeric values do not follow declaration order, so persist or compare members by value,
	/// not by position.
	/// </summary>
	public enum DisplayMode
	{
		/// <summary>
		/// проекты и подпроекты
		/// </summary>
		ProjectsAndSubprojects = 2,

		/// <summary>
		/// проекты и задачи. задачи группируются по сотрудникам
		/// </summary>
		ProjectTasksByEmployee = 1,

		/// <summary>
		/// задачи в проекте
		/// </summary>
		TasksInProject = 3
	}
}
