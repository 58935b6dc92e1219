/*
 * Creates email activity items that act as notifications for an employee, an external employee or
 * a team. Every public entry point settles on a recipient (one given by the caller, the current
 * user, or a user or team id read from a registry constant) and passes the work to TryExecute.
 * TryExecute catches any exception, traces it and returns ItemUniqueId.Empty, so callers never see
 * a throw. The email is built by translating the subject and text into the recipient's language
 * and creating an Email item. Its To address comes from the recipient's first active cached email
 * account, and the recipient's business object type decides whether it is assigned to a team or to
 * a person. Each entry point has two forms: one saves the item at once, and the other queues the
 * save on a caller-supplied DBScript.
 */
using System;
using System.Diagnostics;
using static Nortavex.Business.Constants;
using Nortavex.Business.CRM.Activity;
using Nortavex.Diagnostics.Extensions;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Nortavex.Controls;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.UserNotifications {
	public class SystemEmailNotificationService : IBusinessNotificationService, INotificationService {
		/// <summary>
		/// Static, so every instance shares it. Only TryExecute writes to it, to record failed
		/// notifications.
		/// </summary>
		private static TraceSource ts = new TraceSource("LegacyTraceSource");

		private Portal Portal { get; }

		public SystemEmailNotificationService(Portal portal) {
			Portal = portal;
		}

		/// <summary>
		/// Subject and text are translated using the recipient's own language. When the caller
		/// gives no NotificationTypeId, the type falls back to the system notification type.
		/// </summary>
		private Nortavex.Business.CRM.Activity.Email CreateNotificationEmail(long userId, NotificationParameters notificationParameters) {
			return CreateNotificationEmail(
				userId,
				notificationParameters.ItemId,
				subject: GetMessageInUserLanguage(userId, notificationParameters.Subject),
				text: GetMessageInUserLanguage(userId, notificationParameters.Text),
				typeId: notificationParameters.NotificationTypeId ?? Constants.Common.Dimensions.UserNotificationTypeSystem.Id,
				initiator: notificationParameters.Initiator,
				privateDimensionId: notificationParameters.PrivateDimensionId);
		}

		private Nortavex.Business.CRM.Activity.Email CreateNotificationEmail(
			long ownerId, ItemUniqueId itemId, string subject, string text, long typeId, string initiator, long privateDimensionId) {
			// A zero owner is rejected before any item is created, so no half-built email is left
			// behind.
			if(ownerId == 0)
				throw new ArgumentException("Email notification requires a valid owner id");

			var context = new ConstructionContext();
			context.SetValue("SuppressEmailAccountProvider", true);
			var item = Portal.Application.StartItem.CreateItem(Nortavex.Business.Constants.Activities.Objects.Email.Guid, context, true);

			// If the address lookup throws, the exception is swallowed and the email is still
			// created with To left as created. If the owner has no active account, To is set to
			// null.
			try {
				var emailAddress = GetEmailAddress(ownerId);
				item.Properties["Activity_To"].Value = emailAddress;
			} catch(Exception) { }

			item.Properties["Activity_From"].Value = "Prime";
			// The BOID is looked up from the owner id itself; the Boid carried in the caller's
			// ItemUniqueId is not used here. Exactly one of the two assignment fields ends up set.
			// For example, a team owner gets Team_ID = ownerId and Personnel_ID = null.
			var ownerBoid = Portal.GetItemBOID(ownerId);
			if(ownerBoid == Nortavex.Business.Constants.Organization.Objects.Team.Id) {
				item.Properties["Activity_AssignedTo_Team_ID"].Value = ownerId;
				item.Properties["Activity_AssignedTo_Personnel_ID"].Value = null;
			}
			else if(ownerBoid == Nortavex.Business.Constants.Organization.Objects.Employee.Id ||
			        ownerBoid == Nortavex.Business.Constants.Accounts.Objects.ExternalEmployee.Id) {
				item.Properties["Activity_AssignedTo_Personnel_ID"].Value = ownerId;
				item.Properties["Activity_AssignedTo_Team_ID"].Value = null;
			}
			else {
				// Any other owner type throws. Under TryExecute this becomes a logged failure and
				// an Empty result.
				throw new ArgumentOutOfRangeException(
					$"Email notification can be create only for teams and employees. Owner BO [{ownerBoid}] is not supported");
			}
			item.Properties["Activity_AssignedFrom_Personnel_ID"].Value = null;
			item.Properties["Activity_Item_ID"].Value = itemId.Id;
			// A zero private dimension means none was given, so the email defaults to public
			// security.
			item.Properties["Activity_Private_Dimension_ID"].Value =
				privateDimensionId == 0 ? Constants.Common.Dimensions.SecurityPublic.Id : privateDimensionId;
			item.Properties["Activity_Priority_Dimension_ID"].Value = Constants.Common.Dimensions.PriorityVeryHigh.Id;
			item.Properties["Activity_Subject"].Value = subject;
			item.Properties["Activity_Remarks"].Value = text;
			item.Properties["Activity_Status_Dimension_ID"].Value = Constants.Activities.Dimensions.EmailStatusInbox.Id;
			item.Properties["Activity_Icon_Dimension_ID"].Value = Constants.Activities.Dimensions.EmailIconInbox.Id;
			// The cast relies on CreateItem returning an Email for the Email object Guid.
			return (Nortavex.Business.CRM.Activity.Email)item;
		}

		/// <summary>
		/// Scans the cached email accounts in cache order and returns the address of the first one
		/// that is owned by ownerId and marked active. For example, if the owner's first account is
		/// inactive and the second is active, the second one's address is returned. Returns null
		/// when nothing matches.
		/// </summary>
		private string GetEmailAddress(long ownerId) {
			var emailAccountIds = Portal.Cache.GetCachedIDs(Nortavex.Business.Constants.Activities.Objects.EmailAccount.Id);
			foreach(var emailAccountId in emailAccountIds) {
				if(Portal.Cache.GetItemID(emailAccountId, "[{EmailAccount_Item_ID}]") != ownerId || !Portal.Cache.GetItemBoolean(emailAccountId, "[{EmailAccount_Active}]"))
					continue;
				return Portal.Cache.GetItemText(emailAccountId, "[{EmailAccount_Email}]");
			}
			return null;
		}

		private string GetMessageInUserLanguage(long userId, LocalizableMessage message) {
			var langId = Portal.TryGetUserLanguageNumber(userId);
			return LocalizableMessageTranslator.Translate(message, langId);
		}

		/// <summary>
		/// The email is saved and closed right away. The result is the new item's id, or
		/// ItemUniqueId.Empty if any step failed.
		/// </summary>
		public ItemUniqueId TryCreateNotification(ItemUniqueId recipient, NotificationParameters notificationParameters) {
			return TryExecute(
				recipient,
				notificationParameters,
				() => {
					var item = (BusinessItem) CreateNotificationEmail(recipient.Id, notificationParameters);
					item.SaveAndClose();
					return item.UniqueId;
				});
		}

		/// <summary>
		/// The save is added to dbs rather than run here. The returned id is the item's UniqueId at
		/// the time it is queued.
		/// </summary>
		public ItemUniqueId TryCreateNotification(DBScript dbs, ItemUniqueId recipient, NotificationParameters notificationParameters) {
			return TryExecute(
				recipient,
				notificationParameters,
				() => {
					var item = (BusinessItem) CreateNotificationEmail(recipient.Id, notificationParameters);
					item.SaveAndCloseToDBScript(dbs);
					return item.UniqueId;
				});
		}

		public ItemUniqueId TryCreateCurrentUserNotification(NotificationParameters notificationParameters) {
			return TryCreateNotification(Portal.User.UniqueId, notificationParameters);
		}
		public ItemUniqueId TryCreateCurrentUserNotification(DBScript dbs, NotificationParameters notificationParameters) {
			return TryCreateNotification(dbs, Portal.User.UniqueId, notificationParameters);
		}

		/// <summary>
		/// The recipient id comes from a registry value and is tagged with the Employee BOID. Email
		/// creation reads only the id and works out the real BOID itself.
		/// </summary>
		public ItemUniqueId TryCreateSystemAdministratorNotification(NotificationParameters notificationParameters) {
			return TryCreateNotification(new ItemUniqueId(Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId, Nortavex.Business.Constants.Organization.Objects.Employee.Id), notificationParameters);
		}
		public ItemUniqueId TryCreateSystemAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters) {
			return TryCreateNotification(dbs, new ItemUniqueId(Constants.Common.Registry.SystemNotificationsReceiverUser.ValueId, Nortavex.Business.Constants.Organization.Objects.Employee.Id), notificationParameters);
		}

		public ItemUniqueId TryCreateFinanceAdministratorNotification(NotificationParameters notificationParameters) {
			return TryCreateNotification(new ItemUniqueId(Constants.Connectivity.Registry.FinancialProcessingNotificationReceiverUser.ValueId, Nortavex.Business.Constants.Organization.Objects.Employee.Id), notificationParameters);
		}
		public ItemUniqueId TryCreateFinanceAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters) {
			return TryCreateNotification(dbs, new ItemUniqueId(Constants.Connectivity.Registry.FinancialProcessingNotificationReceiverUser.ValueId, Nortavex.Business.Constants.Organization.Objects.Employee.Id), notificationParameters);
		}

		/// <summary>
		/// The service and customer-portal administrator variants target a team id from the
		/// registry, so the email is assigned to that team.
		/// </summary>
		public ItemUniqueId TryCreateServiceAdministratorNotification(NotificationParameters notificationParameters) {
			return TryCreateNotification(new ItemUniqueId(Constants.Common.Registry.ServiceAdministrationNotificationsReceiverTeam.ValueId, Nortavex.Business.Constants.Organization.Objects.Team.Id), notificationParameters);
		}
		public ItemUniqueId TryCreateServiceAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters) {
			return TryCreateNotification(dbs, new ItemUniqueId(Constants.Common.Registry.ServiceAdministrationNotificationsReceiverTeam.ValueId, Nortavex.Business.Constants.Organization.Objects.Team.Id), notificationParameters);
		}

		public ItemUniqueId TryCreateCustomerServicePortalAdministratorNotification(NotificationParameters notificationParameters) {
			return TryCreateNotification(new ItemUniqueId(Constants.Common.Registry.CustomerServicePortalNotificationsReceiverTeam.ValueId, Nortavex.Business.Constants.Organization.Objects.Team.Id), notificationParameters);
		}
		public ItemUniqueId TryCreateCustomerServicePortalAdministratorNotification(DBScript dbs, NotificationParameters notificationParameters) {
			return TryCreateNotification(dbs, new ItemUniqueId(Constants.Common.Registry.CustomerServicePortalNotificationsReceiverTeam.ValueId, Nortavex.Business.Constants.Organization.Objects.Team.Id), notificationParameters);
		}

		/// <summary>
		/// Runs notifyFunc and never rethrows. Any failure is traced, and ItemUniqueId.Empty is
		/// returned as the failure signal.
		/// </summary>
		private ItemUniqueId TryExecute(ItemUniqueId recipient, NotificationParameters notificationParameters, Func<ItemUniqueId> notifyFunc) {
			try {
				return notifyFunc();
			}
			catch(Exception ex) {
				// The first log attempt shows the recipient's display text and the translated
				// subject and message. Building those can itself throw, which is why it has its
				// own catch.
				try {
					ts.Error(
						ex,
						"Failed to notify recipient. Recipient [" + Portal.Cache.GetItemTextMedium(recipient.Id) +
						"], subject [" + LocalizableMessageTranslator.Translate(notificationParameters.Subject) +
						"], message [" + LocalizableMessageTranslator.Translate(notificationParameters.Text) + "]");
				}
				catch(Exception) {
					// Fallback used when building the readable message failed. It logs the raw
					// recipient id and the untranslated message objects instead.
					ts.Error(ex, $"Failed to notify recipient. Recipient [{recipient.Id}], subject [{notificationParameters.Subject}], message [{notificationParameters.Text}]");
				}
			}
			return ItemUniqueId.Empty;
		}
	}
}
