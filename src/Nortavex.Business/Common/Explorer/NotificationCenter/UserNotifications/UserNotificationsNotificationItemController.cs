/*
 * Builds the notification-center view for the user's active notifications and handles what the
 * user does with each one. GetView stores the business item and the notification center service it
 * receives, then builds a view-info object whose callbacks all read those stored fields. The
 * callbacks cover loading items, opening an item and the four per-item actions. So GetView must
 * run before any callback or either Refresh method is used. Loaded notifications are mapped to
 * view items with their hyperlinks replaced. Opening an item goes to its linked object when there
 * is one, and otherwise to the notification record itself.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using static Nortavex.Business.Constants.Common;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer.NotificationCenter;
using Nortavex.Controls.Explorer.NotificationCenter.UserNotifications;
using Nortavex.Controls.Helpers;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Common.Explorer.NotificationCenter.UserNotifications
{
    /// <summary>
    /// Represents a class that contains methods to work with a view in the "user notifications" mode.
    /// </summary>
    internal class UserNotificationsNotificationItemController : IUserNotificationsNotificationItemController, INotificationItemController
    {
        /// <summary>
        /// Set once at construction; every GetView call re-initialises and returns this same
        /// instance.
        /// </summary>
        private readonly IUserNotificationsNotificationView _view;
        /// <summary>
        /// This field and the two below stay null until GetView assigns them, and every private
        /// callback and both Refresh methods dereference them.
        /// </summary>
        private INotificationCenterService _notificationCenterService;
        private BusinessItem _businessItem;
        private UserNotificationsNotificationViewInfo _info;

        /// <summary>
        /// Initializes a new instance of the <see cref="UserNotificationsNotificationItemController"/> class.
        /// </summary>
        /// <param name="view">View control.</param>
        public UserNotificationsNotificationItemController(IUserNotificationsNotificationView view)
        {
            _view = view;
        }

        /// <summary>
        /// Gets a view for notification center.
        /// </summary>
        /// <param name="businessItem">Business item.</param>
        /// <param name="notificationCenterService">Notification center service.</param>
        /// <returns>View.</returns>
        public async Task<INotificationView> GetView(BusinessItem businessItem, INotificationCenterService notificationCenterService)
        {
            _businessItem = businessItem;
            _notificationCenterService = notificationCenterService;
            // Must come after the two assignments above, because GetViewInfo reads _businessItem
            // for every translation and image.
            _info = GetViewInfo();

            _view.Init(_info);

            // No real asynchronous work happens; the view is handed back through an already
            // completed task.
            return await Task.FromResult(_view);
        }

        private UserNotificationsNotificationViewInfo GetViewInfo()
        {
            var result = new UserNotificationsNotificationViewInfo
            {
                Text = _businessItem.Portal.Translation.GetTranslationText($"{typeof(UserNotificationsNotificationViewInfo).Name}.Text"),
                GetNotificationViewItemsFunc = GetNotificationViewItems,
                OpenItemAction = OpenItem,
                ContextButtonImage = _businessItem.Portal.Images.GetImage("MenuMoreV", new System.Drawing.Size(16, 16)),
                ItemActions = new List<ItemActionInfo<NotificationViewItem>>
                {
                    new ItemActionInfo<NotificationViewItem>
                    {
                        // "ShowDetails" always opens the notification record itself, unlike
                        // OpenItemAction, which prefers the linked object when ItemId is set.
                        Text = _businessItem.Portal.Translation.GetTranslationText("ShowDetails"),
                        Image = _businessItem.Portal.Images.GetImage("edit", new System.Drawing.Size(16, 16)),
                        Action = OpenItemDetails
                    },
                    new ItemActionInfo<NotificationViewItem>
                    {
                        Text = _businessItem.Portal.Translation.GetTranslationText("CopyObjectLinkToEmail"),
                        Image = _businessItem.Portal.Images.GetImage("GenLinkSend", new System.Drawing.Size(16, 16)),
                        Action = Send
                    },
                    new ItemActionInfo<NotificationViewItem>
                    {
                        Text = _businessItem.Portal.Translation.GetTranslationText("Unsubscribe"),
                        Image = _businessItem.Portal.Images.GetImage("undocheckout", new System.Drawing.Size(16, 16)),
                        Action = Unsubscribe
                    },
                    new ItemActionInfo<NotificationViewItem>
                    {
                        Text = _businessItem.Portal.Translation.GetTranslationText("Close"),
                        Image = _businessItem.Portal.Images.GetImage("GenClose", new System.Drawing.Size(16, 16)),
                        Action = Close
                    }
                },
                EditSwitchText = _businessItem.Portal.Translation.GetTranslationText("Edit"),
                SelectAllButtonText = _businessItem.Portal.Translation.GetTranslationText("SelectAll")
            };

            return result;
        }

        /// <summary>
        /// Creates an email item assigned to the current user, puts a link to the notification in
        /// its remarks, and shows it. The method only fills these two properties and displays the
        /// item.
        /// </summary>
        private async Task Send(IInteractive interactive, NotificationViewItem item)
        {
            var link = GetBusinessItemLink(item);
            var newItem = _businessItem.CreateItem(_businessItem.Portal.EmailBusinessObjectGUID, false);
            newItem.Properties["Activity_AssignedTo_Personnel_ID"].Value = _businessItem.Portal.User.ID;
            // The link's HTML is wrapped in a minimal HTML document with a non-breaking space on
            // each side.
            newItem.Properties["Activity_Remarks"].Value = $"<html><body>&nbsp;{link.Html}&nbsp;</body></html>";

            newItem.Show();
            await Task.CompletedTask;
        }

        private BusinessItemLink GetBusinessItemLink(NotificationViewItem item)
        {
            // The link targets the notification record (its Id under the user-notification object
            // type), not the linked item, and uses the notification subject as its caption.
            return new BusinessItemLink(new ItemUniqueId(item.Id, Objects.UserNotification.Id), item.Subject);
        }

        private async Task Unsubscribe(IInteractive interactive, NotificationViewItem item)
        {
            // Both the linked item id and the source item id are passed on; the service decides
            // what the unsubscription applies to.
            await _notificationCenterService.Unsubscribe(interactive, item.ItemId, item.SourceItemId);
        }

        private async Task Close(IInteractive interactive, NotificationViewItem item)
        {
            // Only the notification id is needed; the interactive argument is not used here.
            await _notificationCenterService.Close(item.Id);
        }

        /// <summary>
        /// Used as OpenItemAction. A null item does nothing, and a notification with no linked item
        /// falls back to opening the notification details.
        /// </summary>
        private async Task OpenItem(IInteractive interactive, NotificationViewItem item)
        {
            if (item == null)
            {
                return;
            }
            if (item.ItemId == null)
            {
                await OpenItemDetails(interactive, item);
                return;
            }

            var externalId = item.ItemId.Value;
            var businessItem = _businessItem.Portal.OpenItem(externalId.Id, externalId.Boid, BusinessItem.OpenStyle.Normal);
            // The item has already been opened, so it is closed before the exception is thrown and
            // is not left open behind the "OpenDeleted" error.
            if (businessItem.IsDeletedToRecycleBin())
            {
                businessItem.Close();
                throw new LocalizableException("OpenDeleted", "Can't open item because it's deleted");
            }
            // Reached only when the linked item is not in the recycle bin.
            businessItem.Show();
        }

        private async Task OpenItemDetails(IInteractive interactive, NotificationViewItem item)
        {
            if (item == null)
            {
                return;
            }
            // Opens the notification by its own Id under the user-notification object type,
            // whether or not ItemId is set.
            _businessItem.Portal.OpenItem(item.Id, Objects.UserNotification.Id, BusinessItem.OpenStyle.Normal).Show();
            await Task.CompletedTask;
        }

        /// <summary>
        /// The service call and the "LinkRemoved" translation happen once per call. The Select is
        /// not enumerated here, so each enumeration of the result builds fresh NotificationViewItem
        /// objects. For example, notification 42 gets Key "UserNotification_42", and its text goes
        /// through ReplaceHyperLinks with the translated removed-link text.
        /// </summary>
        private async Task<IEnumerable<NotificationViewItem>> GetNotificationViewItems(IInteractive interactive)
        {
            var result = await _notificationCenterService.GetActiveUserNotifications();
            var removedLinkText = _businessItem.Portal.Translation.GetTranslationText("LinkRemoved");
            return result.Select(i =>
                new NotificationViewItem
                {
                    Id = i.Id.Id,
                    Key = $"UserNotification_{i.Id.Id}",
                    ItemId = i.ItemId,
                    Subject = i.Subject,
                    Text = i.Text.ReplaceHyperLinks(removedLinkText),
                    SourceItemId = i.SourceItemId
                });
        }

        /// <summary>
        /// Refreshes notifications.
        /// </summary>
        public void RefreshNotifications()
        {
            // Depends on GetView having run; before that _info is null.
            _info.RefreshItems();
        }

        /// <summary>
        /// Refreshes notification.
        /// </summary>
        /// <param name="notificationId">Notification identifier.</param>
        public void RefreshNotification(long notificationId)
        {
            // Passes the id straight to the view info, which likewise exists only after GetView.
            _info.RefreshItem(notificationId);
        }
    }
}
