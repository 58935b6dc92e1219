namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    /// The MyCalls desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyCallsDesktopItem : IDesktopItem<MyCallsViewInfo>
    {
    }
}
