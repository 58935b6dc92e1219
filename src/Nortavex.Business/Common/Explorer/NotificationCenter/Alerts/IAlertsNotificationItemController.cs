namespace Nortavex.Business.Common.Explorer.NotificationCenter.Alerts
{
    /// <summary>
    /// The service name under which Startup registers AlertsNotificationItemController.
    /// </summary>
    public interface IAlertsNotificationItemController
    {
    }
}
