/*
 * Extends INotificationService with attempts to create a notification for one of three
 * administrator roles: finance, service, or customer service portal. Each role has two overloads,
 * one taking only NotificationParameters and one that also takes a caller's DBScript, and each
 * returns an ItemUniqueId.
 */
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public interface IBusinessNotificationService : INotificationService
    {
        ItemUniqueId TryCreateFinanceAdministratorNotification(NotificationParameters notificationParameters);
        ItemUniqueId TryCreateFinanceAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters);
        ItemUniqueId TryCreateServiceAdministratorNotification(NotificationParameters notificationParameters);
        ItemUniqueId TryCreateServiceAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters);
        ItemUniqueId TryCreateCustomerServicePortalAdministratorNotification(NotificationParameters notificationParameters);
        ItemUniqueId TryCreateCustomerServicePortalAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters);
    }
}
