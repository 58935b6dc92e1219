/*
 * Holds serializable settings with an optional selected company id, null when none is chosen.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.Commerce
{
    [System.Serializable]
    public class MySalesOrdersSettingsInfo
    {
        public int? SelectedCompanyId { get; set; }
    }
}
