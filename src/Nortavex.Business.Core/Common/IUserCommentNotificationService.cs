/*
 * Declares creating a user notification for a business item.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Common
{
    public interface IUserCommentNotificationService
    {
        void CreateUserNotification(BusinessItem item);
    }
}
