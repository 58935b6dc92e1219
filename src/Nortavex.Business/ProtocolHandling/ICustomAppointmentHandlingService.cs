namespace Nortavex.Business.ProtocolHandling
{
    /// <summary>A customer's own IProtocolHandlingService that another part registers in the container; when one is
    /// registered, Startup serves IProtocolHandlingService with it in place of the built-in one.</summary>
    public interface ICustomAppointmentHandlingService : Nortavex.BW2Client.Extensions.ProtocolHandling.IProtocolHandlingService
    {
    }
}
