namespace Nortavex.Controls.Gantt
{
	/// <summary>
	/// Values start at 1, so a default of 0 is not a defined item type.
	/// </summary>
	public enum GanttItemType
	{
		/// <summary>
		/// проект
		/// </summary>
		Project = 1,

		/// <summary>
		/// подпроект
		/// </summary>
		Subproject   = 2,

		/// <summary>
		/// задача
		/// </summary>
		Task         = 3,

		/// <summary>
		/// встреча
		/// </summary>
		Appointment = 4,

		/// <summary>
		/// веха
		/// </summary>
		Milestone   = 5
	}
}
