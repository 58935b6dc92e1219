namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// A generator a customization registers; when registered it is used instead of the default one.
    /// </summary>
    public interface ICustomZugFerdXmlGenerator : IZugFerdXmlGenerator
    {
    }
}
