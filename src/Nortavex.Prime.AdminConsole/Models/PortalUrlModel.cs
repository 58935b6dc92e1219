namespace Nortavex.Prime.AdminConsole.Models
{
    /// <summary>
    /// Url portal model.
    /// </summary>
    public class PortalUrlModel
    {
        /// <summary>
        /// Gets or sets cportal url.
        /// </summary>
        public string Value { get; set; }
    }
}
