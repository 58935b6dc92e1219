/*
 * Declares a disposable notification center, initialized with a controller and an optional default
 * email account id. It lists active alerts, reminders and user notifications, and it closes
 * notifications, marks them shown or unsubscribes. IUserNotificationController, which is passed to
 * Init, exposes a business item and shows one notification or refreshes them all or one by id.
 */
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Business.Common
{
    public interface INotificationCenterService : System.IDisposable
    {
        Task Init(IUserNotificationController controller, long? userDefaultEmailAccountId);

        Task<IEnumerable<UserNotificationInfo>> GetActiveAlerts();

        Task<IEnumerable<UserNotificationInfo>> GetActiveReminders();

        Task<IEnumerable<UserNotificationInfo>> GetActiveUserNotifications();

        Task Unsubscribe(IInteractive interactive, ItemUniqueId? itemId, ItemUniqueId? sourceItemId);

        Task Close(long userNotificationId);

        Task SetShown(long userNotificationId);
    }

    public interface IUserNotificationController
    {
        OblaTec.BW2Browser.BusinessObjects.BusinessItem Item { get; }

        void ShowNotification(UserNotificationInfo info);

        void RefreshNotifications();

        void RefreshNotification(long id);
    }
}
