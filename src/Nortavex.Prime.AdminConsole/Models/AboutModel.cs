namespace Nortavex.Prime.AdminConsole.Models
{
    /// <summary>
    /// About view model.
    /// </summary>
    public class AboutModel
    {
        /// <summary>
        /// Gets or sets version.
        /// </summary>
        public string Version { get; set; }

        /// <summary>
        /// Gets or sets copyright.
        /// </summary>
        public string Copyright { get; set; }

        /// <summary>
        /// Gets or sets built.
        /// </summary>
        public string Built { get; set; }
    }
}
