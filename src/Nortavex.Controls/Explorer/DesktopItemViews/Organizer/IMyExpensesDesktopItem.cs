namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    /// The MyExpenses desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyExpensesDesktopItem : IDesktopItem<MyExpensesViewInfo>
    {
    }
}
