/*
 * Notifies users about a comment. The recipients are the employees linked in the comment's text
 * together with the users subscribed to the root comment of its thread. Duplicates and the author
 * are removed. Each remaining recipient gets one notification through the injected
 * INotificationService. The subject is the text of the commented item, and the message is the
 * author's name followed by the comment as plain text.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Controls;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.UserNotifications {

	public class UserCommentNotificationService : IUserCommentNotificationService {

		private IBusinessItemTextService BusinessItemTextService { get; }
		private INotificationService NotificationService { get; }

		public UserCommentNotificationService(IBusinessItemTextService textService, INotificationService notificationService) {
			BusinessItemTextService = textService;
			NotificationService = notificationService;
		}

		/// <inheritdoc />
		public void CreateUserNotification(BusinessItem item) {
			string text = item.Properties["Comment_Text"].ValueAsString;
			long authorId = item.Properties["Comment_User_ID"].ValueAsInt64;
			// Mentions come first, then followers. Distinct removes duplicates, and the author is
			// dropped. For example, mentions 5 and 7 plus followers 7 and 9 with author 9 give
			// recipients 5 and 7. Every recipient gets the Employee BOID, including those linked
			// as external employees.
			List<ItemUniqueId> recipientIds = GetReferencedUserIds(text).Concat(GetFollowerUserIds(item)).Distinct().Where(id => id != authorId).Select(id => new ItemUniqueId(id, Constants.Organization.Objects.Employee.Id)).ToList();

			// With no recipients, neither the subject lookup nor any notification happens.
			if(!recipientIds.Any())
				return;

			string subject = BusinessItemTextService.GetText(item.Properties["Comment_Item_ID"].ValueAsInt64, ItemCacheFormat.Medium);
			string message = item.Portal.Cache.GetItemTextMedium(authorId) + "\r\n" + Nortavex.Controls.FormattedTextConverter.ConvertRtfToPlainText(text, false);
			var notificationParameters = new NotificationParameters(item.UniqueId, subject, message);

			// All recipients share one parameters object. Each per-recipient result is discarded,
			// so one failure does not stop the rest.
			foreach (var r in recipientIds) {
				NotificationService.TryCreateNotification(r, notificationParameters);
			}
		}

		/// <inheritdoc />
		public IEnumerable<long> GetFollowerUserIds(BusinessItem item) {
			// An unsaved comment (ID 0) has no thread yet, so it has no followers.
			if(item.ID == 0)
				return Enumerable.Empty<long>();

			// The recursive CTE climbs from this comment up through its parent chain. The final
			// filter keeps only the root, the row with no parent. For example, for reply 30 under
			// 20 under root 10, only the subscribers of comment 10 are returned.
			string query = $@"WITH CommentTree (Comment_ID, Comment_User_ID, Comment_Parent_Comment_ID)
AS
(    
     SELECT Comment_ID, Comment_User_ID, Comment_Parent_Comment_ID
     FROM terpComments WHERE Comment_ID={item.ID}
     UNION ALL
     SELECT t1.Comment_ID, t1.Comment_User_ID, t1.Comment_Parent_Comment_ID 
     FROM terpComments t1 
     JOIN CommentTree t2 ON t2.Comment_Parent_Comment_ID=t1.Comment_ID
)
SELECT UserCommentSubscription_User_ID FROM terpUserCommentSubscriptions cs
JOIN CommentTree ct ON cs.UserCommentSubscription_Comment_ID=ct.Comment_ID
WHERE ct.Comment_Parent_Comment_ID IS NULL";
			
			return item.Portal.GetTable(query).GetTableRows().Select(row => System.Convert.ToInt64(row["UserCommentSubscription_User_ID"])).ToList();
		}

		/// <inheritdoc />
		public IEnumerable<long> GetReferencedUserIds(string text) {
			// Null or empty text yields no references.
			if(string.IsNullOrEmpty(text))
				return Enumerable.Empty<long>();

			var links = Nortavex.Controls.FormattedTextConverter.GetBusinessItemLinks(text);
			// Only links to employees and external employees count as user references. Links to
			// other item types are ignored.
			links = links.Where(link => link.Boid == Constants.Organization.Objects.Employee.Id || link.Boid == Constants.Accounts.Objects.ExternalEmployee.Id).ToList();
			if(!links.Any())
				return Enumerable.Empty<long>();

			return links.Select(link => link.Id).ToList();
		}
	}

}
