/*
 * Internal contract for a notification item: asynchronously builds its view from a business item
 * and the notification center service, and refreshes all notifications or a single one by its long
 * id.
 */
using Nortavex.Controls.Explorer.NotificationCenter;

namespace Nortavex.Business.Common.Explorer.NotificationCenter
{
   using System.Threading.Tasks;
   using OblaTec.BW2Browser.BusinessObjects;

   internal interface INotificationItemController
   {
      Task<INotificationView> GetView(BusinessItem businessItem, INotificationCenterService notificationCenterService);

      void RefreshNotifications();

      void RefreshNotification(long notificationId);
   }
}
