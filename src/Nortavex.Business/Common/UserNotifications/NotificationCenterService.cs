/*
 * Keeps the current user's notification center in step with the database: alerts, activity
 * reminders and user notifications are built from queries, compared with the active notifications
 * stored in the repository, and then added, closed or shown through the controller. Init must run
 * first. It stores the controller that later calls use, runs the alert and reminder checks, shows
 * what has not been shown yet, and only then subscribes to item create, update and delete events.
 * Each event runs the check rules in order, one event at a time. Reminders that lie in the future
 * are re-checked by timers held in a shared dictionary, and Dispose cancels those timers and
 * unsubscribes from the events.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Common.UserNotifications
{
    public class NotificationCenterService : INotificationCenterService, IDisposable
    {
        /// <summary>
        /// Source of the current user, the database queries, the translations and the item events
        /// used by every check.
        /// </summary>
        private readonly Portal portal;
        private readonly IUserNotificationRepository notificationRepository;
        /// <summary>
        /// Created on first use inside CheckAlerts, so the quota checker is never built when the
        /// license check already reports a database quota warning.
        /// </summary>
        private readonly Lazy<DBQuoteChecker> dbQuoteCheckerLazy;
        /// <summary>
        /// Lets only one item event at a time run the check rules, so concurrent events do not
        /// interleave repository writes or controller calls.
        /// </summary>
        private readonly SemaphoreSlim semaphoreSlim = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Rules run in list order for each item event, and the first one that returns a
        /// notification ends the loop. Rules that return null can still act through side effects
        /// such as refreshing the controller or re-checking reminders.
        /// </summary>
        private readonly ICollection<Func<UserNotificationUpdateType, ItemUniqueId, Task<UserNotificationInfo>>> checkRules;
        /// <summary>
        /// Maps an Activity_ID to the token source of its pending delayed re-check, so a newer
        /// check or Dispose can cancel the older timer.
        /// </summary>
        private readonly ConcurrentDictionary<long, CancellationTokenSource> checkReminders = new ConcurrentDictionary<long, CancellationTokenSource>();

        /// <summary>
        /// Set in Init and used by CheckAlerts (through controller.Item) and by every event
        /// handler, so it must be assigned before those run.
        /// </summary>
        private IUserNotificationController controller;

        /// <summary>
        /// Event kinds that make CheckReminder re-query an activity. Together these are all three
        /// item event kinds.
        /// </summary>
        private static readonly HashSet<UserNotificationUpdateType> reminderUserNotificationUpdateTypes =
            new HashSet<UserNotificationUpdateType>
            {
                UserNotificationUpdateType.ItemCreated,
                UserNotificationUpdateType.ItemUpdated,
                UserNotificationUpdateType.ItemDeleted
            };

        /// <summary>
        /// Activity object types that can carry reminders. This set is used both in the reminder
        /// query's IN clause and to filter incoming item events.
        /// </summary>
        private static readonly HashSet<long> reminderBoids =
            new HashSet<long>
            {
                Constants.Activities.Objects.Appointment.Id,
                Constants.Activities.Objects.TelephoneCall.Id,
                Constants.Activities.Objects.Task.Id,
                Constants.Activities.Objects.Note.Id
            };

        public NotificationCenterService(Portal portal)
        {
            this.portal = portal;
            // The repository is resolved from the container, not passed in, so this constructor
            // always uses the registered implementation.
            notificationRepository = ContainerFactory.GetItem<IUserNotificationRepository>();
            dbQuoteCheckerLazy = new Lazy<DBQuoteChecker>(() => new DBQuoteChecker(this.portal));
            checkRules = new List<Func<UserNotificationUpdateType, ItemUniqueId, Task<UserNotificationInfo>>>
                {
                    CheckNewUserNotification,
                    CheckNewEmail,
                    CheckReminder
                };
        }

        public void Dispose()
        {
            // Removes the same three handlers that Init adds. Removing a handler that was never
            // added has no effect, so Dispose is harmless before Init.
            portal.Application.ItemEventCreated -= OnItemCreated;
            portal.Application.ItemEventUpdated -= OnItemUpdated;
            portal.Application.ItemEventDeleted -= OnItemDeleted;

            // Keys are copied to a list first so removals do not disturb the enumeration.
            // TryRemove ensures that each token source is cancelled and disposed only once, even
            // if a timer removes its own entry at the same time.
            foreach (var key in checkReminders.Keys.ToList())
            {
                if (checkReminders.TryRemove(key, out var cts))
                {
                    cts.Cancel();
                    cts.Dispose();
                }
            }
        }

        public async Task Init(IUserNotificationController controller, long? userDefaultEmailAccountId)
        {
            // The controller has to be in place before CheckAlerts, because the license threshold
            // checks read controller.Item.
            this.controller = controller;

            await CheckAlerts(userDefaultEmailAccountId);
            await CheckReminders();
            await ShowNotifications();

            // Subscribing last means no item event reaches CheckItem while the initial checks are
            // still writing notifications.
            portal.Application.ItemEventCreated += OnItemCreated;
            portal.Application.ItemEventUpdated += OnItemUpdated;
            portal.Application.ItemEventDeleted += OnItemDeleted;
        }

        public async Task<IEnumerable<UserNotificationInfo>> GetActiveUserNotifications()
        {
            return await GetActiveNotifications(
                new[]
                {
                    Constants.Common.Dimensions.UserNotificationTypeSystem.Id
                });
        }

        public async Task Unsubscribe(
            IInteractive interactive,
            ItemUniqueId? itemId,
            ItemUniqueId? sourceItemId)
        {
            // Without an item id nothing can be unsubscribed, even if a source item id is given.
            if (!itemId.HasValue)
            {
                throw new LocalizableException("UnsubscribeSupport", "Unsubscribe is not supported");
            }

            // Using |= instead of || makes both attempts run, so one call can remove a following
            // subscription and also turn off a comment subscription. It throws only when neither
            // attempt succeeds.
            var success = false;
            success |= await TryUnsubscribeFromItemFollowing(sourceItemId);
            success |= await TryUnsubscribeFromComment(itemId.Value);

            if (!success)
            {
                throw new LocalizableException("AlreadyUnsubscribed", "Already unsubscribed");
            }
        }

        private async Task<bool> TryUnsubscribeFromItemFollowing(ItemUniqueId? sourceItemId)
        {
            if (!sourceItemId.HasValue)
            {
                return false;
            }

            // Succeeds only when the source item is one of the three subscription object types and
            // still exists in tbw2Items. A subscription that was already deleted yields false,
            // which leads to the "Already unsubscribed" error.
            var result = (sourceItemId.Value.Boid == Constants.Common.Objects.CreateObjectSubscription.Id ||
                          sourceItemId.Value.Boid == Constants.Common.Objects.ItemAssignmentSubscription.Id ||
                          sourceItemId.Value.Boid == Constants.Common.Objects.ItemStatusUpdateSubscription.Id) &&
                         (await portal.GetTableAsync($"SELECT Item_ID FROM tbw2Items WHERE Item_ID = {sourceItemId.Value.Id}")).RowCount > 0;
            if (!result)
            {
                return false;
            }

            // Removing the subscription item itself is the unsubscribe action for item following.
            portal.DeleteItem(sourceItemId.Value.Id, sourceItemId.Value.Boid);
            await Task.CompletedTask;

            return true;
        }

        private async Task<bool> TryUnsubscribeFromComment(ItemUniqueId itemId)
        {
            if (itemId.Boid != Constants.Common.Objects.Comment.Id)
            {
                return false;
            }

            BusinessItem bItem = null;
            try
            {
                // If the opened item is not a Comment, the method falls through and returns false.
                // The finally block still closes whatever was opened.
                bItem = portal.OpenItem(itemId.Id, itemId.Boid, BusinessItem.OpenStyle.Normal);
                if (bItem is Comment comment)
                {
                    using (var dbScript = portal.CreateDBScript())
                    {
                        // Passing false to UpdateSubscription inside the script turns the comment
                        // subscription off, and the change is written when Execute runs.
                        comment.UpdateSubscription(dbScript, false);
                        dbScript.Execute();
                    }

                    await Task.CompletedTask;
                    return true;
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(bItem);
            }

            return false;
        }

        public async Task Close(long userNotificationId)
        {
            // The controller is null-checked because Close can be reached before Init has stored
            // it.
            await notificationRepository.Close(userNotificationId);
            controller?.RefreshNotification(userNotificationId);
        }

        public async Task SetShown(long userNotificationId)
        {
            await notificationRepository.SetShown(userNotificationId);
        }

        public async Task<IEnumerable<UserNotificationInfo>> GetActiveAlerts()
        {
            // Alert notification types. CheckAlerts compares its new alerts with this list, and
            // ShowNotifications shows its members.
            return await GetActiveNotifications(
                new[]
                {
                    Constants.Common.Dimensions.UserNotificationTypeInvalidBusinessObject.Id,
                    Constants.Common.Dimensions.UserNotificationTypeNortavexPrimeLicense.Id,
                    Constants.Common.Dimensions.UserNotificationTypeDatabaseQuote.Id,
                    Constants.Common.Dimensions.UserNotificationTypeEmailAccountAutoReply.Id,
                    Constants.Common.Dimensions.UserNotificationTypeInvalidJobs.Id,
                    Constants.Common.Dimensions.UserNotificationTypeArchivedEmailDeleteWithError.Id
                });
        }

        public async Task<IEnumerable<UserNotificationInfo>> GetActiveReminders()
        {
            return await GetActiveNotifications(
                new[]
                {
                    Constants.Common.Dimensions.UserNotificationTypeActivityReminder.Id
                });
        }

        private async Task CheckAlerts(long? userDefaultEmailAccountId)
        {
            var notifications = new List<UserNotificationInfo>();

            // Invalid business object alerts go only to portal administrators and to the
            // configured system notifications receiver.
            if (portal.User.IsPortalAdministrator || (
                        portal.User.ID == Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId))
            {
                for (var i = 0; i < portal.ConfigurationInfo.BusinessObjectInfos.Count; i++)
                {
                    var info = portal.ConfigurationInfo.BusinessObjectInfos.GetItem(i);
                    if (info.Invalid)
                    {
                        notifications.Add(new UserNotificationInfo
                            {
                                TypeId = Constants.Common.Dimensions.UserNotificationTypeInvalidBusinessObject.Id,
                                Subject = info.CurrentCaption,
                                Text = "Invalid BusinessObject " + info.CurrentCaption,
                                InitiatorName = "CheckAlerts",
                                ItemId = new ItemUniqueId(info.ID, Constants.Common.Objects.BusinessObject.Id)
                            });
                    }
                }
            }

            var dbChecker = dbQuoteCheckerLazy.Value;
            // A user counts as the receiver if configured as such, or if no receiver is configured
            // (ValueId 0) and the user is a portal administrator. For example, with ValueId 0
            // every administrator receives system alerts.
            var isSystemNotificationsReceiver = portal.User.ID == Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId ||
                                                (Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId == 0 && portal.User.IsPortalAdministrator);

            string licenseMessage;
            // License status, web user and campaign target warnings reach all users when the
            // registry flag is set, and otherwise only the receiver.
            if (Constants.Common.Registry.LicenseInformationForAllUsers.Value || isSystemNotificationsReceiver)
            {
                licenseMessage = ClientLicenseChecker.Instance.GetLicenseWarning();
                if (!licenseMessage.IsEmpty())
                {
                    AddLicenseWarningNotification(
                        notifications,
                        licenseMessage,
                        $"License State: {ClientLicenseChecker.Instance.LicenseInfo.State}");
                }

                licenseMessage = ClientLicenseChecker.Instance.GetLicenseWebUserThresholdWarning(controller.Item);
                if (!licenseMessage.IsEmpty())
                {
                    AddLicenseWarningNotification(notifications, licenseMessage, "web users quota warning");
                }

                licenseMessage = ClientLicenseChecker.Instance.GetLicenseCampaignTargetThresholdWarning(controller.Item);
                if (!licenseMessage.IsEmpty())
                {
                    AddLicenseWarningNotification(notifications, licenseMessage, "campaign target quota warning");
                }
            }

            // A database quota warning from the license takes precedence. Only the receiver gets
            // it, and the database quote checker is skipped entirely. The checker runs only when
            // no license quota warning exists, and then its results go to every user.
            licenseMessage = ClientLicenseChecker.Instance.GetLicenseDbQuotaWarning(controller.Item);
            if (!licenseMessage.IsEmpty())
            {
                if (isSystemNotificationsReceiver)
                {
                    AddLicenseWarningNotification(
                        notifications,
                        licenseMessage,
                        $"License State: {ClientLicenseChecker.Instance.DatabaseQuotaState}");
                }
            }
            else
            {
                ICollection<DBQuoteCheckInfo> dbCheckInfos = null;
                try
                {
                    // A failing quota check is logged instead of being thrown, so one failure does
                    // not stop the remaining alert steps.
                    dbCheckInfos = (await dbChecker.Check()).ToList();
                }
                catch (Exception e)
                {
                    portal.Trace.Log(e);
                }

                if (!dbCheckInfos.IsEmpty())
                {
                    notifications.AddRange(dbCheckInfos
                        .Select(i =>
                            new UserNotificationInfo
                            {
                                TypeId = Constants.Common.Dimensions.UserNotificationTypeDatabaseQuote.Id,
                                Subject = portal.Translation.GetTranslationText(i.Key + "Subject"),
                                Text = i.Message,
                                InitiatorName = "CheckAlerts"
                            }));
                }
            }

            // When no receiver is configured, administrators are also told so through a system
            // notification.
            if (Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId == 0 && portal.User.IsPortalAdministrator)
            {
                notifications.Add(
                    new UserNotificationInfo
                    {
                        TypeId = Constants.Common.Dimensions.UserNotificationTypeSystem.Id,
                        Subject =
                            portal.Translation.GetTranslationText("NotificationUserEmpty"),
                        Text = portal.Translation.GetTranslationText("NotificationUserEmpty"),
                        InitiatorName = "CheckAlerts"
                    });
            }

            var items = (await GetActiveAlerts()).ToList();
            // Alerts are only added, never closed here. An alert that no longer applies stays
            // active until it is closed by other means.
            await CheckAlertItems(notifications, items);
        }

        private void AddLicenseWarningNotification(
            List<UserNotificationInfo> items,
            string licenseMessage,
            string stateMessage)
        {
            // Every license warning is also written to the trace log, with the user name and the
            // license state.
            portal.Trace.Log(
                $"License info for user {portal.User.Name}: {licenseMessage}, {stateMessage}, License State: {ClientLicenseChecker.Instance.LicenseInfo.State}");

            items.Add(new UserNotificationInfo
            {
                TypeId = Constants.Common.Dimensions.UserNotificationTypeNortavexPrimeLicense.Id,
                Subject = portal.Translation.GetTranslationText("NortavexPrimeLicenseInfo"),
                Text = licenseMessage,
                InitiatorName = "CheckAlerts"
            });
        }

        private async Task CheckReminders(long? itemId = null)
        {
            // Reminders are reconciled, not only added: active reminders missing from the new
            // result are closed in CheckItems.
            var existItems = (await GetActiveReminders()).ToList();

            var queryBuilder = new StringBuilder(
                               $@"SELECT 
    Activity_ID, 
    Activity_BOID,
    Activity_DateReminder,
    Activity_Subject, 
    Activity_PreviewRemarks,
	Activity_Account_ID,
	Activity_AccountContact_ID
FROM terpActivities 
WHERE 
    Activity_AssignedTo_Personnel_ID = {portal.User.ID} AND 
    Activity_RecycleBin = 0 AND 
    Activity_DateReminder IS NOT NULL AND 
    Activity_BOID IN ({string.Join(", ", reminderBoids)})");

            // With an item id, both the query and the existing reminders are narrowed to that
            // activity, so CheckItems can only close or add that activity's reminder.
            if (itemId.HasValue)
            {
                queryBuilder.Append($" AND Activity_ID = {itemId.Value}");
                existItems = existItems.Where(i => i.ItemId?.Id == itemId).ToList();
            }

            var table = await portal.GetTableAsync(queryBuilder.ToString());

            var items = new List<UserNotificationInfo>();
            if (table.RowCount > 0)
            {
                var now = DateTime.Now;
                foreach (var item in table.GetTableRows())
                {
                    var id = Convert.ToInt64(item["Activity_ID"]);
                    // Any older timer for this activity is cancelled first, so at most one pending
                    // re-check exists per activity.
                    if (checkReminders.TryRemove(id, out var cts))
                    {
                        cts.Cancel();
                    }

                    var dateReminder = Convert.ToDateTime(item["Activity_DateReminder"]);
                    // A reminder in the future produces no notification now. A delayed re-check is
                    // scheduled instead, and CheckItems closes any active reminder for it.
                    if (dateReminder > now)
                    {
                        var delay = dateReminder - now;
                        // The wait is capped at one day. For a reminder 30 hours away, the timer
                        // fires after 24 hours, and that re-check schedules the remaining 6 hours.
                        if (delay > TimeSpan.FromDays(1))
                        {
                            delay = TimeSpan.FromDays(1);
                        }

                        cts = new CancellationTokenSource();
                        checkReminders.TryAdd(id, cts);
                        Task.Run(async () =>
                        {
                            await Task.Delay(delay, cts.Token);
                            // A cancelled delay normally throws inside the task instead of
                            // reaching this check. Either way the cancelled timer does not trigger
                            // a re-check.
                            if (cts.Token.IsCancellationRequested)
                            {
                                cts.Dispose();
                                return;
                            }
                            // TryRemove succeeds only if this timer is still the registered one,
                            // so a timer that was replaced does not re-check the activity.
                            if (checkReminders.TryRemove(id, out cts))
                            {
                                cts.Dispose();
                                // Re-checking only this activity either shows the now-due reminder
                                // or schedules the next step of a reminder more than a day away.
                                await CheckReminders(id);
                            }
                        }, cts.Token);
                    }
                    else
                    {
                        var currentItemId = new ItemUniqueId(id, Convert.ToInt64(item["Activity_BOID"]));
                        var subject = item["Activity_Subject"].ToString();
                        var text = item["Activity_PreviewRemarks"].ToString();

                        var info = new UserNotificationInfo
                            {
                                TypeId = Constants.Common.Dimensions.UserNotificationTypeActivityReminder.Id,
                                InitiatorName = "CheckReminders",
                                Subject = subject,
                                Text = text,
                                ItemId = currentItemId
                            };

                        // For telephone calls the preview remarks are replaced by the contact's
                        // text, a line break and the account's text.
                        if (info.ItemId.Value.Boid == Constants.Activities.Objects.TelephoneCall.Id)
                        {
                            var accountId = Convert.ToInt64(item["Activity_Account_ID"]);
                            var contactId = Convert.ToInt64(item["Activity_AccountContact_ID"]);

                            var accountText = portal.Cache.GetItemTextMedium(accountId);
                            var contactText = portal.Cache.GetItemTextMedium(contactId);

                            info.Text = contactText + "\n" + accountText;
                        }

                        items.Add(info);
                    }
                }
            }

            await CheckItems(items, existItems);
        }

        private async Task<IEnumerable<UserNotificationInfo>> GetActiveNotifications(
            IEnumerable<long> typeIds)
        {
            return await notificationRepository.GetActiveNotificationsByType(portal.User.ID, typeIds);
        }

        private async Task CheckItems(
            IEnumerable<UserNotificationInfo> items,
            IEnumerable<UserNotificationInfo> existItems)
        {
            var comparer = new UserNotificationComparer();
            // The comparer ignores Id, so a rebuilt notification matches its stored counterpart.
            // Stored ones without a match are closed, and new ones without a match are created and
            // get their repository id.
            var itemsToClose = existItems.Except(items, comparer).ToList();
            foreach (var info in itemsToClose)
            {
                await Close(info.Id.Id);
            }

            var itemsToAdd = items.Except(existItems, comparer).ToList();
            foreach (var info in itemsToAdd)
            {
                info.Id = await Add(info);
            }
        }

        private async Task CheckAlertItems(IEnumerable<UserNotificationInfo> items, IEnumerable<UserNotificationInfo> existItems)
        {
            var comparer = new UserNotificationComparer();
            var itemsToAdd = items.Except(existItems, comparer).ToList();
            foreach (var info in itemsToAdd)
            {
                info.Id = await Add(info);
            }
        }

        private async Task<ItemUniqueId> Add(UserNotificationInfo info)
        {
            // Each notification is created with the current user as an Employee item id.
            return await notificationRepository.Create(
                       info,
                       new ItemUniqueId(portal.User.ID, Constants.Organization.Objects.Employee.Id));
        }

        private async void OnItemCreated(ItemEventArgs e)
        {
            await CheckItem(UserNotificationUpdateType.ItemCreated, e.ItemId);
        }

        private async void OnItemUpdated(ItemEventArgs e)
        {
            await CheckItem(UserNotificationUpdateType.ItemUpdated, e.ItemId);
        }

        private async void OnItemDeleted(ItemEventArgs e)
        {
            await CheckItem(UserNotificationUpdateType.ItemDeleted, e.ItemId);
        }

        private async Task CheckItem(UserNotificationUpdateType type, ItemUniqueId itemId)
        {
            // The release sits in finally, so a rule that throws does not block later events.
            await semaphoreSlim.WaitAsync();
            try
            {
                // The rules run through the controller's item in interactive mode, passing this
                // service as the second argument.
                await controller.Item.ExecuteAsInteractiveAsync(async i =>
                {
                    foreach (var rule in checkRules)
                    {
                        var item = await rule(type, itemId);
                        if (item != null)
                        {
                            // A notification whose popup is switched off is only marked as shown
                            // and refreshed, and only if it already has a repository id. A new
                            // email carries an empty id, so nothing is stored for it.
                            if (IsAlertWindowDisabled(item))
                            {
                                if (!item.Id.IsEmpty)
                                {
                                    await SetShown(item.Id.Id);
                                    controller.RefreshNotifications();
                                }
                            }
                            else
                            {
                                controller.ShowNotification(item);
                            }
                            // Stops after the first rule that returned a notification, so later
                            // rules do not run for this event.
                            break;
                        }
                    }
                }, this);
            }
            finally
            {
                semaphoreSlim.Release();
            }
        }

        private async Task ShowNotifications()
        {
            var items = new List<UserNotificationInfo>();
            items.AddRange(await GetActiveAlerts());
            items.AddRange(await GetActiveReminders());
            items.AddRange(await GetActiveUserNotifications());

            // Notifications already displayed in an earlier session are skipped. Suppressed ones
            // are marked as shown so they are not considered again.
            foreach (var item in items.Where(i => !i.WasAlertWindowShown))
            {
                if (IsAlertWindowDisabled(item))
                {
                    if (!item.Id.IsEmpty)
                    {
                        await SetShown(item.Id.Id);
                    }
                }
                else
                {
                    controller.ShowNotification(item);
                }
            }
        }

        private async Task<UserNotificationInfo> CheckNewUserNotification(
            UserNotificationUpdateType type,
            ItemUniqueId itemId)
        {
            if (itemId.Boid != Constants.Common.Objects.UserNotification.Id)
            {
                return null;
            }

            switch (type)
            {
                // Updates and deletes only refresh the displayed notification. Only a newly
                // created notification is loaded and returned for display.
                case UserNotificationUpdateType.ItemUpdated:
                    controller.RefreshNotification(itemId.Id);
                    return null;

                case UserNotificationUpdateType.ItemCreated:
                    // Loads the notification as active for the current user and returns it for
                    // display.
                    return await notificationRepository.GetActiveNotification(portal.User.ID, itemId.Id);

                case UserNotificationUpdateType.ItemDeleted:
                    controller.RefreshNotification(itemId.Id);
                    return null;

                default:
                    throw new ArgumentOutOfRangeException(nameof(type), type, null);
            }
        }

        private async Task<UserNotificationInfo> CheckNewEmail(
            UserNotificationUpdateType type,
            ItemUniqueId itemId)
        {
            if (type != UserNotificationUpdateType.ItemCreated ||
                itemId.Boid != Constants.Activities.Objects.Email.Id)
            {
                return null;
            }

            // A row exists only if the new email is assigned to the current user and has the inbox
            // status. Otherwise no email notification is raised.
            var query =
                       $@"
SELECT 
    [Activity_Subject], 
    [Activity_PreviewRemarks],
    [Activity_Private_Dimension_ID]
FROM [dbo].[terpActivities]
WHERE 
	[Activity_ID] = {itemId.Id} AND 
	[Activity_AssignedTo_Personnel_ID] = {portal.User.ID} AND
	[Activity_Status_Dimension_ID] = {Constants.Activities.Dimensions.EmailStatusInbox.Id}";

            var table = await portal.GetTableAsync(query);
            if (table == null || table.RowCount <= 0)
            {
                return null;
            }

            var privateNotificationId = table.GetValueAsInt64(0, "Activity_Private_Dimension_ID");
            return new UserNotificationInfo
            {
                TypeId = Constants.Common.Dimensions.UserNotificationTypeSystem.Id,
                Id = ItemUniqueId.Empty,
                InitiatorName = "CheckNewEmail",
                Subject = table.GetValueAsString(0, "Activity_Subject"),
                Text = table.GetValueAsString(0, "Activity_PreviewRemarks"),
                ItemId = itemId,
                PrivateNotificationId = privateNotificationId
            };
        }

        private async Task<UserNotificationInfo> CheckReminder(UserNotificationUpdateType type, ItemUniqueId itemId)
        {
            if (!reminderUserNotificationUpdateTypes.Contains(type))
            {
                return null;
            }

            if (!reminderBoids.Contains(itemId.Boid))
            {
                return null;
            }

            // Re-queries just this activity to update its reminder. It always returns null, so
            // reminders are never shown directly through CheckItem's rule loop.
            await CheckReminders(itemId.Id);
            return null;
        }

        private bool IsAlertWindowDisabled(UserNotificationInfo item)
        {
            // Reminder popups are switched by the registry flag for each activity type. A reminder
            // with no item id or a zero BOID is never suppressed. A note reminder falls through to
            // the final check and, not being a system type, is shown.
            if (item.TypeId == Constants.Common.Dimensions.UserNotificationTypeActivityReminder.Id)
            {
                if (!item.ItemId.HasValue ||
                    item.ItemId.Value.Boid == 0)
                {
                    return false;
                }

                if (item.ItemId.Value.Boid == Constants.Activities.Objects.Task.Id)
                {
                    return !Constants.Common.Registry.ShowTaskPopups.Value;
                }

                if (item.ItemId.Value.Boid == Constants.Activities.Objects.TelephoneCall.Id)
                {
                    return !Constants.Common.Registry.ShowCallPopups.Value;
                }

                if (item.ItemId.Value.Boid == Constants.Activities.Objects.Appointment.Id)
                {
                    return !Constants.Common.Registry.ShowAppointmentPopups.Value;
                }
            }

            if (item.ItemId.HasValue)
            {
                // New email notifications are typed as system notifications, so this check must
                // come before the system popup flag below.
                if (item.ItemId.Value.Boid == Constants.Activities.Objects.Email.Id &&
                    "CheckNewEmail".Equals(item.InitiatorName))
                {
                    return !Constants.Common.Registry.ShowEmailPopups.Value;
                }
            }

            // Any remaining system notification follows the message popup flag, and all other
            // types are always shown.
            return item.TypeId == Constants.Common.Dimensions.UserNotificationTypeSystem.Id &&
                   !Constants.Common.Registry.ShowMessageNotificaionPopups.Value;
        }
    }
}
