namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Finances
{
    /// <summary>
    /// The service name under which Startup registers OverdueReceivablesPaymentsController.
    /// </summary>
    public interface IOverdueReceivablesPaymentsController
    {
    }
}
