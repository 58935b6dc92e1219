namespace Nortavex.WS.Entities
{
    /// <summary>
    /// The portal the mobile service belongs to, as GetPortalConfiguration returns it; Guid is the
    /// portal's Guid in text form.
    /// </summary>
    public class PortalConfigurationInfo
    {
        public string Guid { get; set; }

        public string DisplayName { get; set; }

        public string Version { get; set; }
    }
}
