namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    /// The MyAppointments desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyAppointmentsDesktopItem : IDesktopItem<MyAppointmentsViewInfo>
    {
    }
}
