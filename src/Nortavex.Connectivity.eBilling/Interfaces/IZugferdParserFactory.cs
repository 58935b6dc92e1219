namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// Picks the parser that reads the given electronic invoice.
    /// </summary>
    public interface IZugferdParserFactory
    {
        IEBillingParser GetZugferdParser(string xmlDoc);
    }
}
