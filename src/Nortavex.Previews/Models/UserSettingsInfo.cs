/*
 * Per-user settings holding a dock layout string.
 */
namespace Nortavex.Previews.Models
{
    public class UserSettingsInfo
    {
        public string DockLayout { get; set; }
    }
}
