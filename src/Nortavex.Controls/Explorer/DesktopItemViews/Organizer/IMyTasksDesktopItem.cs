namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    /// The MyTasks desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyTasksDesktopItem : IDesktopItem<MyTasksViewInfo>
    {
    }
}
