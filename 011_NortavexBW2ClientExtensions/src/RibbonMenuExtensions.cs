namespace Nortavex.BW2Client.Extensions
{
    /// <summary>
    /// Ribbon placement of a menu item: its custom data under <see cref="RibbonPropertiesTag"/>
    /// holds the ribbon properties ("group=...;groupText=..."), as an action's RibbonProperties do.
    /// </summary>
    public static class RibbonMenuExtensions
    {
        public const string RibbonPropertiesTag = "RibbonProperties";
    }
}
