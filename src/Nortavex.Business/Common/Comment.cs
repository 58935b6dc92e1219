/*
 * Extends the comment business item with a Follow flag that records whether the current user
 * subscribes to the comment's thread, and with @-mention suggestions in the text editor. When the
 * item is opened, OnOpenItemInternal adds a query that walks from the comment up through its
 * parents and joins the current user's subscriptions. OnAfterOpen reads that result back by the
 * shared table name and stores it as the flag's loaded value. On save, a changed flag inserts or
 * deletes a subscription row for the thread's root comment, and new comments or edited text queue
 * a notification job.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BusinessSuite.Comments;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;

namespace Nortavex.Business.Common
{
    public class Comment : CommentBase
    {
        /// <summary>
        /// This is the name of the property that mirrors whether the current user follows this
        /// thread; OnAfterOpen fills it and OnSaveInternal turns changes to it into subscription
        /// rows.
        /// </summary>
        private const string FollowPropertyName = "Runtime_Follow";
        public void OpenThread()
        {
            // Opens the item named by Comment_Item_ID and creates a comments preview from it,
            // pointing the preview at the same ID before showing it.
            var commentId = Properties["Comment_Item_ID"].ValueAsInt64;
            var commentsPreview = OpenItem(commentId, BusinessItem.OpenStyle.Normal, null).CreateItem(Constants.Common.Objects.CommentsPreview.Guid, false);
            commentsPreview.Properties["Runtime_Item_ID"].Value = commentId;
            commentsPreview.Show();
        }

        [SuppressMessage("ReSharper", "VirtualMemberCallInConstructor")]
        protected override void OnCreate()
        {
            base.OnCreate();
            // A new comment starts with Follow set to true.
            Properties.Add(FollowPropertyName,
                           BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean,
                           true,
                           PropertyInfo.ContentType.ctNormal).MustNotSave = false;
        }

        public static void OnOpenItemInternal(long ItemID, BusinessObjectInfo boi, DBScript dbs)
        {
            // The result table name ID_Follow is what OnAfterOpen reads back. The CTE starts at
            // this comment and each recursive step moves to the parent, so it yields the comment
            // and all its ancestors (42 with parent 17 gives 42 and 17). The WHERE on the
            // subscription's user keeps only those rows the current user subscribes to.
            dbs.AddSelect(ItemID + "_Follow",
                "WITH CommentTree (Comment_ID, Comment_User_ID, Comment_Parent_Comment_ID)\r\n" +
                "AS\r\n" +
                "(    \r\n" +
                "     SELECT Comment_ID, Comment_User_ID, Comment_Parent_Comment_ID\r\n" +
                "     FROM terpComments WHERE Comment_ID=" + ItemID + "\r\n" +
                "     UNION ALL\r\n" +
                "     SELECT t1.Comment_ID, t1.Comment_User_ID, t1.Comment_Parent_Comment_ID \r\n" +
                "     FROM terpComments t1 \r\n" +
                "     JOIN CommentTree t2 ON t2.Comment_Parent_Comment_ID=t1.Comment_ID\r\n" +
                ")\r\n" +
                "SELECT * FROM CommentTree ct\r\n" +
                "LEFT JOIN terpUserCommentSubscriptions cs ON ct.Comment_ID=cs.UserCommentSubscription_Comment_ID\r\n" +
                "WHERE cs.UserCommentSubscription_User_ID=" + dbs.Portal.User.ID);
        }

        protected override void OnAfterOpen(ResultSet rs)
        {
            base.OnAfterOpen(rs);

            // Any row means the user follows some comment on the path from this one to the root.
            var hasSubscription = rs.GetTable(ID + "_Follow")
                .GetTableRows()
                .Any();

            // Setting both values makes the loaded state the baseline, so HasChanged in
            // OnSaveInternal reflects only edits made after opening.
            Properties[FollowPropertyName].ManagedValue = hasSubscription;
            Properties[FollowPropertyName].OriginalValue = hasSubscription;
        }

        protected override void OnSaveInternal(DBScript dbs, System.Collections.Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            // The subscription SQL is appended to the same script, after the statements from the
            // base save.
            if (Properties[FollowPropertyName].HasChanged)
            {
                UpdateSubscription(dbs, Properties[FollowPropertyName].ValueAsBoolean);
            }
            // ID 0 marks a comment that is not yet saved. New comments and text edits both queue a
            // CreateCommentNotification job, which is identified by the comment GUID plus a fresh
            // GUID for each job.
            if (ID == 0 || Properties["Comment_Text"].HasChanged)
            {
                var parameters = new NameValueCollection()
                {
                    ["CommentGuid"] = GUID
                };
                JobEngine.AddJobForItemToDBScript(dbs, "CreateCommentNotification", System.Guid.NewGuid().ToString(), parameters, Portal.User.ID);
            }
        }

        [SuppressMessage("ReSharper", "VirtualMemberCallInConstructor")]
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            // Typing @ starts mention suggestions, and each suggestion request is answered from
            // GetEmployeeList using the user's input.
            switch (e)
            {
                case TextEditorControl.ActivateIntellisenseEventArg a:
                    a.StartToken = "@";
                    break;
                case TextEditorControl.GetIntellisenseSuggestionsEventArg b:
                    b.Suggestions = GetEmployeeList(b.UserInput);
                    break;
            }
        }

        internal void UpdateSubscription(DBScript dbs, bool subscriptionActive)
        {
            // Subscriptions are stored against the thread's root comment, not the comment itself,
            // using @rootID from GetRootCommentIdQuery. The IF NOT EXISTS check keeps a repeated
            // follow from inserting a duplicate row.
            if (subscriptionActive)
            {
                dbs.AddSQL(
                    $@"{GetRootCommentIdQuery(ResolvedID(dbs))}
IF NOT EXISTS (SELECT 1 FROM terpUserCommentSubscriptions WHERE               
UserCommentSubscription_User_ID = {Portal.User.ID} AND UserCommentSubscription_Comment_ID = @rootID)
BEGIN
   INSERT INTO terpUserCommentSubscriptions (UserCommentSubscription_User_ID, UserCommentSubscription_Comment_ID)
   VALUES ({Portal.User.ID},@rootID)
END");
                return;
            }

            // Unfollowing deletes the current user's row for the root comment; if there is no such
            // row, the DELETE affects nothing.
            dbs.AddSQL(
                $@"{GetRootCommentIdQuery(ID.ToString())}
DELETE FROM terpUserCommentSubscriptions               
WHERE UserCommentSubscription_Comment_ID = @rootID AND UserCommentSubscription_User_ID = {Portal.User.ID}");
        }

        private string GetRootCommentIdQuery(string commentId)
        {
            // Returns a SQL prefix that declares @rootID and fills it, so callers append
            // statements that use @rootID to the same batch. It walks up the same ancestor chain
            // as OnOpenItemInternal and picks the comment with no parent: for 42 → 17 → none,
            // @rootID becomes 17.
            return
                "DECLARE @rootID INT;\r\n" +
                "WITH CommentTree (Comment_ID, Comment_User_ID, Comment_Parent_Comment_ID)\r\n" +
                "   AS\r\n" +
                "   (    \r\n" +
                "        SELECT Comment_ID, Comment_User_ID, Comment_Parent_Comment_ID\r\n" +
                "        FROM terpComments WHERE Comment_ID=" + commentId + "\r\n" +
                "        UNION ALL\r\n" +
                "        SELECT t1.Comment_ID, t1.Comment_User_ID, t1.Comment_Parent_Comment_ID \r\n" +
                "        FROM terpComments t1 \r\n" +
                "        JOIN CommentTree t2 ON t2.Comment_Parent_Comment_ID=t1.Comment_ID\r\n" +
                "   )\r\n" +
                "SELECT TOP 1 @rootID=Comment_ID FROM CommentTree \r\n" +
                "WHERE Comment_Parent_Comment_ID IS NULL";
        }

        private IEnumerable<IntellisenseSuggestion> GetEmployeeList(string userInput)
        {
            // Mention candidates come from the cache: employees and external employees together,
            // keeping only those whose Personnel_Active is true, sorted by short name.
            var personnelIds = Portal.Cache.GetCachedIDs(Constants.Organization.Objects.Employee.Id);
            var personnelIds2 = Portal.Cache.GetCachedIDs(Constants.Accounts.Objects.ExternalEmployee.Id);

            IntellisenseSuggestion[] result = personnelIds.Concat(personnelIds2)
                .Where(id => Portal.Cache.GetItemBoolean(id, "[{Personnel_Active}]"))
                .Select(id => new IntellisenseSuggestion()
                {
                    Id = id,
                    Boid = Portal.Cache.GetItemBOID(id),
                    SearchText = Portal.Cache.GetItemText(id, "[{Personnel_ShortName}]"),
                    DisplayText = Portal.Cache.GetItemTextMedium(id)
                })
                .OrderBy(item => item.SearchText)
                .ToArray();

            // Empty input shows every active candidate. Otherwise short names must start with the
            // input, ignoring case, so "mk" matches "MKL".
            if (!string.IsNullOrEmpty(userInput))
            {
                result = result
                    .Where(x => x.SearchText.StartsWith(userInput, System.StringComparison.OrdinalIgnoreCase))
                    .ToArray();
            }

            // When nothing matches, a single placeholder carrying only the translated
            // NoMatchesFound text is returned, so the list is never empty.
            if (!result.Any())
            {
                result = new[] { new IntellisenseSuggestion() { DisplayText = Portal.Translation.GetTranslationText("NoMatchesFound") } };
            }

            return result;
        }

        public override bool IsDeletedToRecycleBin()
        {
            // Reads the current value of Comment_RecycleBin, while WasDeletedToRecycleBin reads
            // the value as loaded, before any unsaved change.
            return Properties["Comment_RecycleBin"].ValueAsBoolean;
        }

        public override bool WasDeletedToRecycleBin()
        {
            return System.Convert.ToBoolean(Properties["Comment_RecycleBin"].OriginalValue);
        }
    }
}
