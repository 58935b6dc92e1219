/*
 * Three states of a time record, implicitly numbered from Scheduled at 0.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    public enum TimeRecordStatus
    {
        Scheduled,
        Done,
        Paused
    }
}
