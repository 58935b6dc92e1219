/*
 * Holds whether the notification center is visible and its selected item index.
 */
namespace Nortavex.Controls.Explorer.NotificationCenter
{
    public class NotificationCenterUserSettings
    {
        public bool Visible { get; set; }
        public int SelectedItemIndex { get; set; }
    }
}
