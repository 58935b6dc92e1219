namespace Nortavex.Controls.Explorer.DesktopItemViews.Finances
{
    /// <summary>
    /// The OverdueReceivablesPayments desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IOverdueReceivablesPaymentsDesktopItem : IDesktopItem<OverdueReceivablesPaymentsViewInfo>
    {
    }
}
