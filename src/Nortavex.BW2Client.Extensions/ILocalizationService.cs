namespace Nortavex.BW2Client.Extensions
{
    /// <summary>
    /// Provides a functionality for localization
    /// </summary>
    public interface ILocalizationService
    {
        /// <summary>
        /// Get localized string by a specified key
        /// </summary>
        /// <param name="key">Key</param>
        /// <returns>Value</returns>
        string GetText(string key);
    }
}
