namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    /// The MyTimeRecords desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyTimeRecordsDesktopItem : IDesktopItem<MyTimeRecordsViewInfo>
    {
    }
}
