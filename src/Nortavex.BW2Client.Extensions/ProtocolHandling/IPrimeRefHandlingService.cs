namespace Nortavex.BW2Client.Extensions.ProtocolHandling
{
    /// <summary>
    /// Handles primeref links (links to portal items picked up from files); Startup registers the
    /// default handler under this name.
    /// </summary>
    public interface IPrimeRefHandlingService : IProtocolHandlingService
    {
    }
}
