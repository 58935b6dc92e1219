namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Finances
{
    /// <summary>
    /// The service name under which Startup registers ReceivablesPaymentsController.
    /// </summary>
    public interface IReceivablesPaymentsController
    {
    }
}
