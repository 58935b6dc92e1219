/*
 * Feeds the reminders section of the notification center, where each reminder points to an
 * activity. GetView builds a translated view info whose item actions snooze, dismiss or complete
 * the linked activity. GetNotificationViewItems loads the shown reminders, queries their
 * activities for start date and assigner, and puts both ahead of the reminder text. Item actions
 * open the activity, apply the change, save it and remove the focused row. GetView must run before
 * any handler or refresh, since they read the fields it sets.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Business.CRM.Activity;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.Explorer.NotificationCenter;
using Nortavex.Controls.Explorer.NotificationCenter.Reminders;
using Nortavex.Controls.Helpers;
using Nortavex.Utils;

namespace Nortavex.Business.Common.Explorer.NotificationCenter.Reminders;

internal class RemindersNotificationItemController : IRemindersNotificationItemController
{
	private readonly IRemindersNotificationView view;
	private INotificationCenterService notificationCenterService;
	private OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem;
	private RemindersNotificationViewInfo info;

	public RemindersNotificationItemController(IRemindersNotificationView view)
	{
		this.view = view;
	}

	public async Task<INotificationView> GetView(
		OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem, INotificationCenterService notificationCenterService)
	{
		this.businessItem = businessItem;
		this.notificationCenterService = notificationCenterService;

		// There are five item actions: three snooze options that differ only in the minutes passed
		// to PostponeItem, then dismiss and mark-as-complete, all routed through
		// ExecuteItemAction.
		var viewInfo = new RemindersNotificationViewInfo()
		{
			Text = businessItem.Portal.Translation.GetTranslationText("RemindersNotificationViewInfo.Text"),
			ContextButtonImage = businessItem.Portal.Images.GetImage("MenuMoreV", new System.Drawing.Size(16, 16)),
			ItemActions = new List<ItemActionInfo<NotificationViewItem>>
			{
				new ItemActionInfo<NotificationViewItem>
				{
					Text = businessItem.Portal.Translation.GetTranslationText("RemindIn5Minutes"),
					Image = businessItem.Portal.Images.GetImage("AdmReminder", new System.Drawing.Size(16, 16)),
					Action = async (interactive, item) => { await PostponeItem(interactive, item, 5); }
				},
				new ItemActionInfo<NotificationViewItem>
				{
					Text = businessItem.Portal.Translation.GetTranslationText("RemindIn15Minutes"),
					Image = businessItem.Portal.Images.GetImage("AdmReminder", new System.Drawing.Size(16, 16)),
					Action = async (interactive, item) => { await PostponeItem(interactive, item, 15); }
				},
				new ItemActionInfo<NotificationViewItem>
				{
					Text = businessItem.Portal.Translation.GetTranslationText("RemindIn30Minutes"),
					Image = businessItem.Portal.Images.GetImage("AdmReminder", new System.Drawing.Size(16, 16)),
					Action = async (interactive, item) => { await PostponeItem(interactive, item, 30); }
				},

				new ItemActionInfo<NotificationViewItem>
				{
					Text = businessItem.Portal.Translation.GetTranslationText("Dismiss"),
					Image = businessItem.Portal.Images.GetImage("GenOnOffButton", new System.Drawing.Size(16, 16)),
					Action = Dismiss
				},

				new ItemActionInfo<NotificationViewItem>
				{
					Text = businessItem.Portal.Translation.GetTranslationText("MarkAsComplete"),
					Image = businessItem.Portal.Images.GetImage("flag-complete", new System.Drawing.Size(16, 16)),
					Action = Complete
				},
			},

			GetNotificationViewItemsFunc = GetNotificationViewItems,
			OpenItemAction = OpenItem,
			EditSwitchText = businessItem.Portal.Translation.GetTranslationText("Edit"),
			SelectAllButtonText = businessItem.Portal.Translation.GetTranslationText("SelectAll"),
		};

		info = viewInfo;

		view.Init(info);

		return await Task.FromResult(view);
	}

	/// <summary>
	/// For example, the 15-minute option calls Snooze(15) on the opened activity, which is then
	/// saved like the other actions.
	/// </summary>
	private async Task PostponeItem(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item, int postponeMinutes)
	{
		await ExecuteItemAction(interactive, item, i => i.Snooze(postponeMinutes));
	}

	private async Task Dismiss(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item)
	{
		await ExecuteItemAction(interactive, item, i => i.DismissReminder());
	}

	private async Task Complete(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item)
	{
		await ExecuteItemAction(interactive, item, i => i.Complete());
	}

	/// <summary>
	/// This is the shared path for all reminder actions, and reminders without a linked item are
	/// ignored.
	/// </summary>
	private async Task ExecuteItemAction(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item, Action<IReminderActivityItem> action)
	{
		if (item == null || !item.ItemId.HasValue)
			return;

		// The item is opened with the Normal style and is not shown here, only changed and saved.
		var i = businessItem.OpenItem(item.ItemId.Value.Id, item.ItemId.Value.Boid, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
		try
		{
			action((i as IReminderActivityItem)!);	
			i.SaveAndClose();

			// This runs only after a successful save, so a failed action leaves the row in the
			// list.
			info.DeleteFocusedItem();
		}
		finally
		{
			// Covers the case where the action or the save throws, so the opened item does not
			// stay open; after SaveAndClose it is already closed and skipped.
			if (i is { IsClosed: false })
				i.Close();
		}
		await Task.CompletedTask;
	}

	private async Task OpenItem(OblaTec.BW2Browser.IInteractive interactive, NotificationViewItem item)
	{
		if (item == null || !item.ItemId.HasValue)
			return;

		businessItem.OpenItem(item.ItemId.Value.Id, item.ItemId.Value.Boid).Show();
		await Task.CompletedTask;
	}

	private async Task<IEnumerable<NotificationViewItem>> GetNotificationViewItems(OblaTec.BW2Browser.IInteractive interactive)
	{
		var reminders = await notificationCenterService.GetActiveReminders();
		// Reminders without a linked activity are dropped here, because the query below looks up
		// activities by id.
		var items = reminders.Where(i => i.WasAlertWindowShown && i.ItemId != null).ToList();
		// Returning early avoids an empty IN () list in the query.
		if (items.IsEmpty())
			return Enumerable.Empty<NotificationViewItem>();

		// The IN list is built from the activity ids; for example, ids 12 and 40 give IN (12, 40).
		string exprString = @"
SELECT 
    Activity_ID,
    Activity_DateStart,
    Activity_AssignedFrom_Personnel_ID
FROM terpActivities 
WHERE Activity_ID IN (" + string.Join(", ", items.Select(i => i.ItemId!.Value.Id)) + ")";
		var table = await businessItem.Portal.GetTableAsync(exprString);

		// Indexed by Activity_ID so each reminder finds its activity's start date and assigner in
		// one lookup.
		var activityInfos = table.GetTableRows()
			.Select(row => new { Id = Convert.ToInt64(row["Activity_ID"]), DateStart = Convert.ToDateTime(row["Activity_DateStart"]), AssignedById = Convert.ToInt64(row["Activity_AssignedFrom_Personnel_ID"]) })
			.ToDictionary(i => i.Id);

		var replaceValue = businessItem.Portal.Translation.GetTranslationText("LinkRemoved");

		return items.Where(i => activityInfos.ContainsKey(i.ItemId!.Value.Id)).Select(i =>
		{
			// Reminders whose activity was not returned by the query are skipped above.
			var activityInfo = activityInfos[i.ItemId!.Value.Id];
			var text = new System.Text.StringBuilder();
			// The text has three lines: the start date and time, then the assigner's medium item
			// text, then the reminder text with links replaced.
			text.AppendLine($"{activityInfo.DateStart.ToShortDateString()} {activityInfo.DateStart.ToShortTimeString()}");
			// An assigner id of 0 gives an empty second line instead of a cache lookup.
			text.AppendLine(activityInfo.AssignedById == 0 ? string.Empty : this.businessItem.Portal.Cache.GetItemTextMedium(activityInfo.AssignedById));
			text.Append(i.Text.ReplaceHyperLinks(replaceValue));

			return new NotificationViewItem
			{
				Id = i.Id.Id,
				Key = i.Id.Guid,
				Subject = i.Subject,
				Text = text.ToString(),
				ItemId = i.ItemId,
				SourceItemId = i.SourceItemId,
			};
		});
	}

	public void RefreshNotifications()
	{
		info.RefreshItems();
	}

	/// <summary>
	/// Refreshes one entry by notification Id, the Id taken from i.Id.Id when items are built.
	/// </summary>
	public void RefreshNotification(long notificationId)
	{
		info.RefreshItem(notificationId);
	}
}
