namespace Nortavex.Controls.Activities
{
    /// <summary>
    /// Kanban view interface for type of my tasks
    /// </summary>
    public interface IMyTasksKanbanView: OblaTec.BW2Browser.Controls.IMenuProvider
	{
        /// <summary>
        /// Initializes the kanban view with its view information.
        /// </summary>
        void Init(MyKanbanViewInfo info);
    }
}
