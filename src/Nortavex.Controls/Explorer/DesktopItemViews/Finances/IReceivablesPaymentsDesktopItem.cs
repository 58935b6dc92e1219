namespace Nortavex.Controls.Explorer.DesktopItemViews.Finances
{
    /// <summary>
    /// The ReceivablesPayments desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IReceivablesPaymentsDesktopItem : IDesktopItem<ReceivablesPaymentsViewInfo>
    {
    }
}
