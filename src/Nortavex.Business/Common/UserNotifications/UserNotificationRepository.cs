/*
 * Reads and writes notification records for the current user, using SQL queries and
 * UserNotification business items. The read paths combine one shared SELECT with a user-and-teams
 * restriction and map each row to UserNotificationInfo. That SELECT left-joins the state table for
 * the current user so it can report whether the alert was shown. Create builds a notification item
 * with the recipient in either the user field or the team field, then saves it at once or queues
 * it on a DBScript. Close stamps the closed date on the item. SetShown adds the per-user state row
 * that the queries later read back as WasAlertWindowShown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Common.UserNotifications {

	public class UserNotificationRepository : IUserNotificationRepository {

		private Portal Portal { get; }

		public UserNotificationRepository(Portal portal) {
			Portal = portal;
		}

		/// <inheritdoc />
		public async Task<IEnumerable<UserNotificationInfo>> GetActiveNotificationsByType(long userId, IEnumerable<long> typeIds) {
			// A notification counts as active when its Closed date is null. Rows come back oldest
			// first. Parsing is lazy, so rows are converted only when the result is enumerated.
			var query = GetActiveNotificationsQuery() + $@"
WHERE 
    {GetSqlRestrictionByUser(userId)}
    AND [UserNotification_Type_Dimension_ID] IN ({string.Join(",", typeIds)})
    AND [UserNotification_Closed] IS NULL
ORDER BY [UserNotification_Date]";
			return (await Portal.GetTableAsync(query)).GetTableRows().Select(ParseUserNotificationTableRow);
		}

		/// <inheritdoc />
		public async Task<UserNotificationInfo> GetActiveNotification(long userId, long notificationId) {
			// Returns null when the notification does not exist, is closed, or is not visible to
			// this user or their teams.
			var query = $@"{GetActiveNotificationsQuery()}
WHERE 
[UserNotification_ID] = {notificationId}
AND {GetSqlRestrictionByUser(userId)}
AND [UserNotification_Closed] IS NULL";
			return (await Portal.GetTableAsync(query)).GetTableRows().Select(ParseUserNotificationTableRow).FirstOrDefault();
		}

		/// <summary>
		/// The join is tied to Portal.User. So the state column is filled only when the current
		/// user already has a state row for that notification, whatever userId the caller passed.
		/// </summary>
		private string GetActiveNotificationsQuery() {
			return $@"
SELECT 
    [UserNotification_ID],
    [UserNotification_BOID],
    [UserNotification_Type_Dimension_ID],
    [UserNotification_Initiator],
    [UserNotification_Subject],
    [UserNotification_Text],
    [UserNotification_Item_ID],
    [UserNotification_Item_BOID],
    [UserNotification_Source_Item_ID],
    [UserNotification_Source_Item_BOID],
    [UserNotificationState_UserNotification_ID]
FROM [dbo].[terpUserNotifications]
LEFT JOIN [terpUserNotificationStates] ON [UserNotificationState_UserNotification_ID] = [UserNotification_ID]
  AND [UserNotificationState_User_ID] = {Portal.User.ID}";
		}

		/// <summary>
		/// Only the current user is supported; any other userId throws. A user with no teams is
		/// matched by user id only. For example, user 12 in teams 3 and 4 gives
		/// "(UserNotification_User_ID = 12 OR UserNotification_Team_ID IN (3,4))".
		/// </summary>
		private string GetSqlRestrictionByUser(long userId) {
			IEnumerable<long> teamIds;
			if(userId == Portal.User.ID) {
				teamIds = Portal.User.GetTeamIds();
			} else {
				throw new NotImplementedException(
					"Loading user notifications for users other than the current user is not implemented");
			}

			if(!teamIds.Any()) {
				return $"UserNotification_User_ID = {userId}";
			}
			return $@"(
UserNotification_User_ID = {userId}
OR
UserNotification_Team_ID IN ({string.Join(",", teamIds)})
)";
		}

		/// <summary>
		/// ItemId and SourceItemId stay null when their stored BOID is 0. WasAlertWindowShown is
		/// true when the joined state id is non-zero.
		/// </summary>
		private UserNotificationInfo ParseUserNotificationTableRow(ITableRow row) {
			var itemId = System.Convert.ToInt64(row["UserNotification_Item_ID"]);
			var itemBoid = System.Convert.ToInt64(row["UserNotification_Item_BOID"]);
			var sourceItemId = System.Convert.ToInt64(row["UserNotification_Source_Item_ID"]);
			var sourceItemBoid = System.Convert.ToInt64(row["UserNotification_Source_Item_BOID"]);
			var typeId = System.Convert.ToInt64(row["UserNotification_Type_Dimension_ID"]);

			return new UserNotificationInfo {
				Id = new ItemUniqueId(System.Convert.ToInt64(row["UserNotification_ID"]), System.Convert.ToInt64(row["UserNotification_BOID"])),
				TypeId = typeId,
				InitiatorName = row["UserNotification_Initiator"]?.ToString(),
				Subject = row["UserNotification_Subject"]?.ToString(),
				Text = row["UserNotification_Text"]?.ToString(),
				ItemId = itemBoid != 0 ? (ItemUniqueId?) new ItemUniqueId(itemId, itemBoid) : null,
				SourceItemId = sourceItemBoid != 0 ? (ItemUniqueId?) new ItemUniqueId(sourceItemId, sourceItemBoid) : null,
				WasAlertWindowShown = System.Convert.ToInt64(row["UserNotificationState_UserNotification_ID"]) != 0
			};
		}

		/// <summary>
		/// The work is synchronous; the task returned is already complete.
		/// </summary>
		public Task<ItemUniqueId> Create(UserNotificationInfo info, ItemUniqueId recipient) {
			var itemObj = CreateNotificationItem(info, recipient);
			itemObj.SaveAndClose();
			return Task.FromResult(itemObj.UniqueId);
		}

		public Task<ItemUniqueId> Create(DBScript dbs, UserNotificationInfo info, ItemUniqueId recipient) {
			var itemObj = CreateNotificationItem(info, recipient);
			itemObj.SaveAndCloseToDBScript(dbs);
			return Task.FromResult(itemObj.UniqueId);
		}

		private UserNotificationItem CreateNotificationItem(UserNotificationInfo info, ItemUniqueId recipient) {
			var itemObj = (UserNotificationItem) Portal.CreateItem(Constants.Common.Objects.UserNotification.Guid, false);
			itemObj.Properties[GetNotificationItemRecipientFieldName(recipient)].Value = recipient.Id;
			itemObj.Properties["UserNotification_Type_Dimension_ID"].Value = info.TypeId;
			itemObj.Properties["UserNotification_Date"].Value = DateTime.Now;
			itemObj.Properties["UserNotification_Initiator"].Value = info.InitiatorName;
			// The subject is cut to 500 characters with an ellipsis. IsPrivate is true only when
			// PrivateNotificationId equals the private security dimension.
			itemObj.Properties["UserNotification_Subject"].Value = info.Subject.TruncateTo(500, addEllipsis: true);
			itemObj.Properties["UserNotification_Text"].Value = info.Text;
			itemObj.Properties["UserNotification_IsPrivate"].Value = info.PrivateNotificationId == Constants.Common.Dimensions.SecurityPrivate.Id;
			AssignItemUniqueId(info.ItemId, itemObj.Properties["UserNotification_Item_ID"], itemObj.Properties["UserNotification_Item_BOID"]);
			AssignItemUniqueId(info.SourceItemId, itemObj.Properties["UserNotification_Source_Item_ID"], itemObj.Properties["UserNotification_Source_Item_BOID"]);
			return itemObj;
		}

		/// <summary>
		/// Employees go to the user field and teams to the team field. Any other BOID, including
		/// ExternalEmployee, throws.
		/// </summary>
		private string GetNotificationItemRecipientFieldName(ItemUniqueId recipient) {
			if(recipient.Boid == Constants.Organization.Objects.Employee.Id)
				return "UserNotification_User_ID";
			if(recipient.Boid == Constants.Organization.Objects.Team.Id)
				return "UserNotification_Team_ID";
			throw new ArgumentException(nameof(recipient));
		}

		/// <summary>
		/// A null id leaves both fields untouched. A non-zero Id is stored directly, with the BOID
		/// taken from the value or else looked up. With no Id but a Guid, both fields are resolved
		/// at save time: the id through ResolveID and the BOID through a subselect on tbw2Items.
		/// With neither an Id nor a Guid, nothing is set.
		/// </summary>
		private void AssignItemUniqueId(ItemUniqueId? id, BusinessProperty idProperty, BusinessProperty boidProperty) {
			if(!id.HasValue)
				return;

			var idValue = id.Value;
			if(idValue.Id != 0) {
				idProperty.Value = idValue.Id;
				boidProperty.Value = idValue.Boid != 0 ? idValue.Boid : Portal.GetItemBOID(idValue.Id);
			}
			else if(!string.IsNullOrEmpty(idValue.Guid)) {
				idProperty.Value = new ResolveID(idValue.Guid);
				if(idValue.Boid != 0) {
					boidProperty.Value = idValue.Boid;
				}
				else {
					boidProperty.Value = new ResolveSQLSubselect("Item_BOID",
						"SELECT Item_BOID FROM tbw2Items WHERE Item_Guid = " + BW2GlobalModule.CDBStr(idValue.Guid));
				}
			}
		}

		/// <inheritdoc />
		public async Task Close(long notificationId) {
			// The finally block closes the item even if the save throws, so it is not left open
			// for write.
			var item = Portal.OpenItem(notificationId, Constants.Common.Objects.UserNotification.Id, BusinessItem.OpenStyle.OpenForWrite);
			try {
				item.Properties["UserNotification_Closed"].Value = DateTime.Now;
				item.SaveAndClose();
			}
			finally {
				BusinessItem.CloseItemIfOpen(item);
			}
			await Task.CompletedTask;
		}

		/// <inheritdoc />
		public async Task SetShown(long notificationId) {
			// Insert-if-absent: the left join filters out an existing pair for this notification
			// and the current user. Repeated calls therefore add at most one row.
			var sql = $@"INSERT INTO terpUserNotificationStates 
(UserNotificationState_UserNotification_ID, UserNotificationState_User_ID)
SELECT s.NotificationId, s.UserId
FROM (SELECT {notificationId} AS NotificationId, {Portal.User.ID} AS UserId) s
LEFT JOIN terpUserNotificationStates t ON t.UserNotificationState_UserNotification_ID = s.NotificationId
  AND t.UserNotificationState_User_ID = s.UserId
WHERE t.UserNotificationState_UserNotification_ID IS NULL";

			// The script is executed at once inside its own using block, not queued on a caller's
			// DBScript.
			using(var dbs = Portal.CreateDBScript()) {
				dbs.AddSQL(sql);
				dbs.Execute();
			}
			await Task.CompletedTask;
		}
	}

}
