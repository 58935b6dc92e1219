namespace Nortavex.Business.ProtocolHandling
{
    /// <summary>Handles mailto hand-off files (a new e-mail); Startup registers the default handler under this name.</summary>
    public interface IMailToHandlingService : Nortavex.BW2Client.Extensions.ProtocolHandling.IProtocolHandlingService
    {
    }
}
