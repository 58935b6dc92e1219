/*
 * Links an email activity to CRM records and to its conversation. The sender address is matched
 * against accounts, contacts, private contacts and personnel, and each relation field is filled by
 * the first fitting match while still zero. If nothing matches, an account is guessed from the
 * address's domain. Reply message ids from the headers are then matched against earlier
 * activities' UIDs to set the parent activity and, where missing, the project. All results are
 * written into the passed item's properties.
 */
using System.Collections.Generic;
using System.Text;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.EmailAccountInfos;
using Nortavex.Utils;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.Business.EmailAccount
{
    public class EmailRelationService : IEmailRelationService
    {
        /// <summary>
        /// Used only by the domain lookup; every other query goes through the item's own portal.
        /// </summary>
        private readonly Portal portal;

        public EmailRelationService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Header threading runs even without an address; the two steps write different fields, so
        /// their order does not change the result.
        /// </summary>
        public void SetEmailRelations(BusinessItem bi, string emailAddress)
        {
            if (!string.IsNullOrEmpty(emailAddress))
            {
                SetRelationsByEmailAddress(bi, emailAddress);
            }

            SetEmailRelationsByHeaders(bi);
        }

        private void SetRelationsByEmailAddress(BusinessItem bi, string emailAddress)
        {
            emailAddress = emailAddress.ToLower(System.Globalization.CultureInfo.InvariantCulture);

            // COALESCE lets an email account's item and object type replace the address row's own.
            // Active defaults to 1 when no account, contact or personnel row joins, so such items
            // rank with the active ones. Single quotes are doubled to keep the literal intact.
            string query =
                "SELECT COALESCE(EmailAccount_Item_ID,EmailAddress_Item_ID) AS EmailAddress_Item_ID\r\n" +
                ", COALESCE(EmailAccount_Item_BOID,Item_BOID) AS Item_BOID\r\n" +
                ", COALESCE(Account_Active,AccountContact_Active,Personnel_Active,1) AS Active\r\n" +
                "FROM tbw2EmailAddresses\r\n" +
                "    JOIN tbw2Items ON EmailAddress_Item_ID = Item_ID\r\n" +
                "    LEFT JOIN terpEmailAccounts ON EmailAccount_ID=EmailAddress_Item_ID\r\n" +
                "    LEFT JOIN terpAccounts ON Account_ID=EmailAddress_Item_ID\r\n" +
                "    LEFT JOIN terpAccountsContacts ON AccountContact_ID=EmailAddress_Item_ID\r\n" +
                "    LEFT JOIN terpPersonnels ON Personnel_ID=EmailAccount_Item_ID\r\n" + "WHERE\r\n" +
                "    EmailAddress_Address = '" + emailAddress.Replace("'", "''") + "'\r\n" + "ORDER BY Active DESC";
            Table t = bi.Portal.GetTableNoCacheUpdate(query);
            if (t.Rows.Count == 0)
            {
                // The domain fallback never replaces an account that is already set.
                if (bi.Properties["Activity_Account_ID"].ValueAsInt64 == 0L)
                {
                    bi.Properties["Activity_Account_ID"].Value = this.GetAccountIdByDomainName(emailAddress);
                }

                return;
            }

            // Each field is filled only while still zero, so the first matching row wins; rows
            // come ordered by Active descending, so active rows precede inactive (0) ones.
            for (int row = 0; row <= t.RowCount - 1; row++)
            {
                long itemId = t.GetValueAsInt64(row, 0);
                long itemBoid = t.GetValueAsInt64(row, 1);
                var businessObjectInfo = bi.Portal.ConfigurationInfo.BusinessObjectInfos[itemBoid];
                // The branches are tested in order: account field, contact field, private-contact
                // object, assigned-from personnel field. An item that fits the account branch
                // never reaches the later ones, even when the account is already filled.
                if (businessObjectInfo[bi.Properties["Activity_Account_ID"].BrowseGUID])
                {
                    if (bi.Properties["Activity_Account_ID"].ValueAsInt64 == 0L)
                    {
                        bi.Properties["Activity_Account_ID"].Value = itemId;
                    }
                }
                else if (businessObjectInfo[bi.Properties["Activity_AccountContact_ID"].BrowseGUID])
                {
                    if (bi.Properties["Activity_AccountContact_ID"].ValueAsInt64 == 0L)
                    {
                        bi.Properties["Activity_AccountContact_ID"].Value = itemId;
                        // The contact's own account overwrites any account set by an earlier row,
                        // so the account stays consistent with the chosen contact.
                        bi.Properties["Activity_Account_ID"].Value = bi.GetSQLValue(string.Format("SELECT AccountContact_Account_ID FROM terpAccountsContacts WHERE AccountContact_ID = {0}", itemId));
                    }
                }
                else if (businessObjectInfo.ID == Constants.Accounts.Objects.PrivateContact.Id)
                {
                    if (bi.Properties["Activity_PersonnelContact_ID"].ValueAsInt64 == 0L)
                    {
                        // A private contact counts only if it is active and belongs to the
                        // assignee; exactly one row must come back, otherwise the field stays
                        // empty.
                        var privateContactQuery = string.Format(
                            "SELECT PersonnelContact_ID FROM terpPersonnelsContacts WHERE PersonnelContact_ID = {0} AND PersonnelContact_Personnel_ID = {1} AND PersonnelContact_Active = 1",
                            itemId,
                            bi.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64);

                        Table foundPrivateContacts = bi.Portal.GetTableNoCacheUpdate(privateContactQuery);
                        if (foundPrivateContacts.RowCount == 1)
                        {
                            bi.Properties["Activity_PersonnelContact_ID"].Value = foundPrivateContacts.GetValueAsInt64(0, 0);
                        }
                    }
                }
                else if (
                    businessObjectInfo[bi.Properties["Activity_AssignedFrom_Personnel_ID"].BrowseGUID] &&
                    bi.Properties["Activity_Personnel_ID"].ValueAsInt64 == 0L &&
                    bi.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64 != itemId)
                {
                    bi.Properties["Activity_Personnel_ID"].Value = itemId;
                }
            }
        }

        private long GetAccountIdByDomainName(string emailAddress)
        {
            int atSignIndex = emailAddress.IndexOf("@");
            if (atSignIndex == -1)
            {
                return 0L;
            }

            var domain = emailAddress.Substring(atSignIndex + 1);
            string query = "SELECT Account_ID FROM terpAccounts WHERE Account_Website1 LIKE " + BW2GlobalModule.CDBStr("%." + domain);
            Table t = this.portal.GetTableNoCacheUpdate(query);

            // Anything but exactly one hit counts as ambiguous and yields 0.
            return t.RowCount != 1 ? 0L : t.GetValueAsInt64(0, "Account_ID");
        }

        private void SetEmailRelationsByHeaders(BusinessItem bi)
        {
            // Threading can be turned off in the registry, and it never replaces an existing
            // parent link.
            if (!Constants.Activities.Registry.SetEmailRelationsByHeaders.Value)
            {
                return;
            }

            if (!bi.Properties["Activity_Activity_ID"].IsEmpty)
            {
                return;
            }

            List<string> msgIds = (bi as Email).GetAllReplyMsgIds();
            if (msgIds.Count == 0)
            {
                return;
            }

            // Takes the newest non-deleted activity of the same business object whose UID equals a
            // reply id. The self-join brings in that activity's parent so the parent's project
            // wins.
            var sb = new StringBuilder($@"
SELECT 
  TOP 1 t1.Activity_ID, 
  t1.Activity_Activity_ID, 
  COALESCE(
    t2.Activity_Project_ID, t1.Activity_Project_ID
  ), 
  COALESCE(
    t2.Activity_ProjectTask_ID, t1.Activity_ProjectTask_ID
  ) 
FROM 
  terpActivities t1 
  LEFT JOIN terpActivities t2 ON t2.Activity_ID = t1.Activity_Activity_ID 
WHERE 
  t1.Activity_RecycleBin = 0 AND t1.Activity_BOID = {bi.BusinessObject.ID}");
            // An unsaved item has ID 0 and cannot match itself; a saved one must be excluded.
            if (bi.ID != 0L)
            {
                sb.Append($" AND t1.Activity_ID <> {bi.ID} ");
            }

            if (!bi.Properties["Activity_AssignedTo_Personnel_ID"].IsEmpty)
            {
                sb.Append($" AND t1.Activity_AssignedTo_Personnel_ID = {bi.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64} ");
            }

            if (!bi.Properties["Activity_AssignedTo_Team_ID"].IsEmpty)
            {
                sb.Append($" AND t1.Activity_AssignedTo_Team_ID = {bi.Properties["Activity_AssignedTo_Team_ID"].ValueAsInt64} ");
            }

            sb.Append(" AND (");
            // Ids 'a' and 'b' give (t1.Activity_UID = 'a' OR t1.Activity_UID = 'b').
            for (int i = 0; i <= msgIds.Count - 1; i++)
            {
                if (i > 0)
                {
                    sb.Append(" OR ");
                }

                sb.Append("t1.Activity_UID = '" + msgIds[i].Replace("'", "''") + "'");
            }

            sb.Append(") ORDER BY t1.Activity_DateStart DESC");
            Table t = bi.Portal.GetTable(sb.ToString());
            if (t.RowCount > 0)
            {
                // If matched activity 42 has parent 17, the email gets 17; if 42 has no parent, it
                // gets 42.
                long rootActivityId = t.GetValueAsInt64(0, 1);
                if (rootActivityId == 0L)
                {
                    rootActivityId = t.GetValueAsInt64(0, 0);
                }

                long projectId = t.GetValueAsInt64(0, 2);
                long projectTaskId = t.GetValueAsInt64(0, 3);
                bi.Properties["Activity_Activity_ID"].Value = rootActivityId;
                // Project and task are copied together, and only onto an email without a project,
                // so a task never pairs with a foreign project.
                if (projectId != 0L && bi.Properties["Activity_Project_ID"].IsEmpty)
                {
                    bi.Properties["Activity_Project_ID"].Value = projectId;
                    bi.Properties["Activity_ProjectTask_ID"].Value = projectTaskId;
                }
            }
        }
    }
}
