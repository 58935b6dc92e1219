namespace Nortavex.BW2Client.Extensions.ProtocolHandling
{
    /// <summary>
    /// A primeref handler that a solution registers in place of the default one; when registered,
    /// Startup hands primeref links to it.
    /// </summary>
    public interface ICustomPrimeRefHandlingService : IProtocolHandlingService
    {
    }
}
