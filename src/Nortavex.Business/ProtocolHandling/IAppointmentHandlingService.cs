namespace Nortavex.Business.ProtocolHandling
{
    /// <summary>Handles ical hand-off files (appointment import); Startup registers the default handler under this name.</summary>
    public interface IAppointmentHandlingService : Nortavex.BW2Client.Extensions.ProtocolHandling.IProtocolHandlingService
    {
    }
}
