/*
 * Feeds the alerts section of the notification center. GetView stores the business item and the
 * service, builds a translated view info wired to this class's handlers, and initialises the view
 * with it. The view later calls back to load items, open an alert's linked item or the
 * notification record itself, and close alerts. The Refresh methods forward to the same view info.
 * GetView must run first, because every handler and refresh reads fields it sets.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using static Nortavex.Business.Constants;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.Explorer.NotificationCenter;
using Nortavex.Controls.Explorer.NotificationCenter.Alerts;
using Nortavex.Controls.Helpers;
using Nortavex.Utils;

namespace Nortavex.Business.Common.Explorer.NotificationCenter.Alerts;

internal class AlertsNotificationItemController : IAlertsNotificationItemController
{
	private readonly IAlertsNotificationView view;
	private INotificationCenterService notificationCenterService;
	private OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem;
	private AlertsNotificationViewInfo info;

	public AlertsNotificationItemController(IAlertsNotificationView view)
	{
		this.view = view;
	}

	public async System.Threading.Tasks.Task<INotificationView> GetView(
		OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem, INotificationCenterService notificationCenterService)
	{
		this.businessItem = businessItem;
		this.notificationCenterService = notificationCenterService;

		var viewInfo = new AlertsNotificationViewInfo()
		{
			Text = businessItem.Portal.Translation.GetTranslationText("AlertsNotificationViewInfo.Text"),
			GetNotificationViewItemsFunc = GetNotificationViewItems,
			OpenItemAction = OpenItem,
			ContextButtonImage = businessItem.Portal.Images.GetImage("MenuMoreV", new System.Drawing.Size(16, 16)),
			ItemShowDetailActionInfo = new ItemActionInfo<NotificationViewItem>
			{
				Text = businessItem.Portal.Translation.GetTranslationText("ShowDetails"),
				Image = businessItem.Portal.Images.GetImage("edit", new System.Drawing.Size(16, 16)),
				Action = OpenItemDetails
			},
			ItemCloseActionInfo = new ItemActionInfo<NotificationViewItem>
			{
				Text = businessItem.Portal.Translation.GetTranslationText("Close"),
				Image = businessItem.Portal.Images.GetImage("GenClose", new System.Drawing.Size(16, 16)),
				Action = Close
			},
			EditSwitchText = businessItem.Portal.Translation.GetTranslationText("Edit"),
			SelectAllButtonText = businessItem.Portal.Translation.GetTranslationText("SelectAll"),
		};

		// Kept so that RefreshNotifications and RefreshNotification reach the same object the view
		// was initialised with.
		info = viewInfo;

		view.Init(info);

		return await System.Threading.Tasks.Task.FromResult(view);
	}

	private async System.Threading.Tasks.Task OpenItemDetails(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item)
	{
		if (item == null)
			return;

		// Opens the notification record itself, by its own Id under the user-notification object
		// type, unlike OpenItem, which opens the linked item.
		businessItem.Portal.OpenItem(item.Id, Nortavex.Business.Constants.Common.Objects.UserNotification.Id).Show();
		await System.Threading.Tasks.Task.CompletedTask;
	}

	private async System.Threading.Tasks.Task OpenItem(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item)
	{
		// An alert without a linked item has nothing to open, so a click on it does nothing.
		if (item == null || !item.ItemId.HasValue)
			return;

		businessItem.OpenItem(item.ItemId.Value.Id, item.ItemId.Value.Boid).Show();
		await System.Threading.Tasks.Task.CompletedTask;
	}

	private async System.Threading.Tasks.Task<IEnumerable<NotificationViewItem>> GetNotificationViewItems(OblaTec.BW2Browser.IInteractive interactive)
	{
		var replaceValue = businessItem.Portal.Translation.GetTranslationText("LinkRemoved");
		// Only alerts whose alert window has already been shown are listed, and hyperlinks in
		// their text are swapped for the translated LinkRemoved text.
		return (await notificationCenterService.GetActiveAlerts())
			.Where(i => i.WasAlertWindowShown)
			.Select(i => new NotificationViewItem
			{
				Id = i.Id.Id,
				Key = i.Id.Guid,
				Subject = i.Subject,
				Text = i.Text.ReplaceHyperLinks(replaceValue),
				ItemId = i.ItemId,
				SourceItemId = i.SourceItemId
			});
	}

	private async System.Threading.Tasks.Task Close(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item)
	{
		// Closes the alert in the service by its notification Id; the view is not updated here.
		await notificationCenterService.Close(item.Id);
	}

	public void RefreshNotifications()
	{
		info.RefreshItems();
	}

	public void RefreshNotification(long notificationId)
	{
		// Refreshes just the entry with this notification Id, which matches the Id set from
		// i.Id.Id when items are built.
		info.RefreshItem(notificationId);
	}
}
