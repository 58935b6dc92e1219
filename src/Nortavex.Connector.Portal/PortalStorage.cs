/*
 * Batches portal writes into one database script that is opened with a transaction and runs only
 * when Commit is called. Most methods queue SQL, item saves, deletes, notifications, or auto-reply
 * and reject mails onto that script. Callers queue their work, call Commit once, and then dispose.
 * Commit executes the script and then invokes the optional OnCommitAction callback.
 * GetBlockingUserId instead queries the portal directly, and the static UpdateAccessStatusSuccess
 * runs a separate storage instance from creation to commit.
 */
using System;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Activities;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connector.Portal.Settings;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using ActivityObjects = Nortavex.Business.Constants.Activities.Objects;
using OrganizationObjects = Nortavex.Business.Constants.Organization.Objects;
using CommonDimensions = Nortavex.Business.Constants.Common.Dimensions;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// provides the functionality to read or write to the portal
    /// </summary>
    public class PortalStorage : ConverterPortalStorage, IPortalStorage, IConverterPortalStorage, IDisposable
    {
        private static readonly TraceSource Trace = new TraceSource("Connectivity.Mail");

        /// <summary>
        /// Runs only after Execute returns in Commit; an exception from Execute skips it.
        /// </summary>
        public Action OnCommitAction { get; set; }

        public PortalStorage() : base(OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript())
        {    
            // A begin-transaction is queued ahead of any caller work, and all transactions are
            // committed when the script executes, so the queued statements are applied in one run.
            dbScript.AddBeginTransaction();
            dbScript.AddCommitAllTransactionsOnExecute();
            dbScript.AutomaticCacheUpdate = false;
        }

        public ResultSet Commit()
        {
            // Nothing queued by the other methods reaches the database before this call.
            var result =  dbScript.Execute();

            OnCommitAction?.Invoke();

            return result;
        }
        
        public void AddSQL(string sql)
        {
            dbScript.AddSQL(sql);
        }

        public void AddSQL(string sql, params object[] args)
        {
            dbScript.AddSQL(sql, args);
        }

        public void DeactivateConnectorUser(long externalConnectorUserId, int errorCount)
        {
            BusinessItem businessItem = null;
            try
            {
                // The user item is opened for write, its active flag is cleared, and the auth
                // error count and the current time are recorded. The save is queued on the script
                // rather than written now.
                businessItem = dbScript.Portal.OpenItem(externalConnectorUserId, BusinessItem.OpenStyle.OpenForWrite);
                businessItem.Properties["ExternalConnectorUser_Active"].ManagedValue = false;
                businessItem.Properties["ExternalConnectorUser_AuthErrorCount"].ManagedValue = errorCount;
                businessItem.Properties["ExternalConnectorUser_AuthErrorDate"].ManagedValue = DateTime.Now;
                businessItem.SaveAndCloseToDBScript(dbScript);
            }
            finally
            {
                // Runs even when opening or saving throws, so an item left open for write is
                // closed.
                BusinessItem.CloseItemIfOpen(businessItem);
            }
        }

        public void AddSelect(string alias, string sql)
        {
            dbScript.AddSelect(alias, sql);
        }

        public void AddSQLIgnoreException(string sql)
        {
            dbScript.AddSQLIgnoreException(sql);
        }

        public void AddSQLIgnoreException(string sql, params object[] args)
        {
            dbScript.AddSQLIgnoreException(sql, args);
        }

        public void AddDeleteItemUnchecked(long itemId, long itemBoid)
        {
            dbScript.AddDeleteItemUnchecked(itemId, itemBoid);
        }

        public void DeleteActivityToRecycleBin(long itemId, long itemBoid, long userId)
        {
            DeleteInfo deleteInfo = dbScript.Portal.CreateDeleteInfo(null);
            deleteInfo.DeleteItem(itemId, itemBoid);
            // The delete info holds this single item, and its deletion is queued on the script.
            dbScript.Portal.PerformDeleteInfo(deleteInfo, dbScript);
        }

        public void RestoreActivityFromRecycleBin(long itemId, long itemBoid)
        {
            var activity = (ActivityBase)dbScript.Portal.OpenItem(itemId, itemBoid, BusinessItem.OpenStyle.OpenForWrite);
            activity.RestoreFromRecycleBin();
            // The restore is applied to the opened item and its save is queued, so the change is
            // written at Commit.
            activity.SaveAndCloseToDBScript(dbScript);
        }

        public void CheckAndCreateAutoReplyMail(long recipientId, string emailAddress, string emailReplyToAddress, string receivedMailSubject, string receivedMailGuid)
        {
            MailAutoReply.CheckAndCreateAutoReplyMail(this.dbScript.Portal, recipientId, emailAddress, emailReplyToAddress, receivedMailSubject, receivedMailGuid, this.dbScript);
        }

        public void CreateAutoReplyMail(long emailAccountId, string emailReplyToAddress, string receivedEmailSubject, string receivedEmailGuid)
        {
            MailAutoReply.CreateAutoReplyMail(this.dbScript.Portal, emailAccountId, emailReplyToAddress, receivedEmailSubject, receivedEmailGuid, this.dbScript);
        }

        public void CreateRejectReplyMail(EmailAccount emailAccount, string emailReplyToAddress, string receivedEmailSubject, string reasonKey)
        {
            var newEmail = dbScript.Portal.CreateTypedItem<Nortavex.Business.CRM.Activity.Email>(ActivityObjects.Email.Guid, true);

            // assigned to
            if (emailAccount.ItemBoid == OrganizationObjects.Team.Id)
                newEmail.Properties["Activity_AssignedTo_Team_ID"].Value = emailAccount.ItemId;
            else
                newEmail.Properties["Activity_AssignedTo_Personnel_ID"].Value = emailAccount.ItemId;

            newEmail.Properties["Activity_AssignedFrom_Personnel_ID"].Value = null;

            // email addresses
            newEmail.Properties["Activity_To"].Value = emailReplyToAddress;
            newEmail.Properties["Activity_From"].Value = emailAccount.Email;
            var privateProperty = newEmail.Properties["Activity_Private_Dimension_ID"];
            var privateDimensionId = emailAccount.EmailPrivateId;
            // An account privacy value of 0 falls back by owner: team accounts get the team
            // security dimension and all others the private one.
            if (privateDimensionId == 0)
                privateDimensionId = emailAccount.ItemBoid == OrganizationObjects.Team.Id ? CommonDimensions.SecurityTeam.Id : CommonDimensions.SecurityPrivate.Id;
            privateProperty.ManagedValue = privateDimensionId;

            // subject
            newEmail.Properties["Activity_Subject"].TruncateAndAssign("RE:" + receivedEmailSubject, "...");

            // remarks
            newEmail.Properties["Activity_Remarks"].Value = newEmail.GetCaptionByKey(reasonKey);

            // SendEmail is given this script, which ties the mail to this batch.
            newEmail.SendEmail(dbScript);
        }

        public string GetResolverString(string itemGuid)
        {
            return ResolveID.GetResolverString(this.dbScript, itemGuid);
        }

        public void Dispose()
        {
            this.dbScript.Dispose();
        }

        public void PerformDeleteInfoIfSelectionExists(DeleteInfo di, string conditionSql)
        {
            // The select named ItemStillExists gates the delete. The delete runs only if the
            // condition query returns rows when the script executes, not when it is queued.
            dbScript.AddSelect("ItemStillExists", conditionSql);
            dbScript.AddIf(DBCondition.NonEmpty, "ItemStillExists");
            dbScript.Portal.PerformDeleteInfo(di, dbScript);
            dbScript.AddEndIf();
        }

        public void CreateNotification(ItemUniqueId recipient, long itemId, long itemBoid, LocalizableMessage subject, LocalizableMessage details)
        {
            // This overload passes privacy dimension 0.
            CreateNotification(recipient, itemId, itemBoid, subject, details, 0);
        }

        public void CreateNotification(ItemUniqueId recipient, long itemId, long itemBoid, LocalizableMessage subject, LocalizableMessage details, long privateDimensionId)
        {
            var notif = new OblaTec.BW2Browser.Tools.NotificationParameters(new ItemUniqueId(itemId, itemBoid), subject, details, privateDimensionId);
            ContainerFactory.GetItem<OblaTec.BW2Browser.Tools.INotificationService>().TryCreateNotification(dbScript, recipient, notif);
        }

        public void SetItemRead(string itemGuid, long itemBoid, long userId, bool isRead)
        {
            dbScript.Portal.SetItemRead(dbScript, itemGuid, itemBoid, userId, isRead);
        }

        public void SetItemRead(long itemId, long itemBoid, long userId, bool isRead)
        {
            dbScript.Portal.SetItemRead(dbScript, itemId, itemBoid, userId, isRead);
        }

        public void AddUpdateAccessStatusSuccess(long emailAccountId)
        {
            AddSQL(@"UPDATE terpEmailAccounts
SET EmailAccount_LastAccessDate = GETDATE(), 
EmailAccount_LastSuccessDate = GETDATE(),
EmailAccount_StatusText=''
WHERE EmailAccount_ID = @1", emailAccountId);
        }

        public void AddUpdateAccessStatusError(long emailAccountId, string message)
        {
            AddSQL(@"UPDATE terpEmailAccounts
SET EmailAccount_LastAccessDate = GETDATE(),
EmailAccount_LastErrorDate = GETDATE(),
EmailAccount_StatusText = @2
WHERE EmailAccount_ID = @1", emailAccountId, message?.TruncateTo(200) ?? string.Empty);
        }

        public static void UpdateAccessStatusSuccess(long emailAccountId)
        {
            try
            {
                // Uses its own storage instance and commits at once. Any failure is traced and
                // swallowed, so the caller continues.
                using (var portalStorage = new PortalStorage())
                {
                    portalStorage.AddUpdateAccessStatusSuccess(emailAccountId);
                    portalStorage.Commit();
                }
            }
            catch (Exception exception)
            {
                Trace.Error(exception, "Failed to update pop3 email account status");
            }
        }

        public long GetBlockingUserId(long itemId)
        {
            try
            {
                var sql = string.Format("SELECT Session_User_ID FROM tbw2ItemsLocks\r\nINNER JOIN tbw2Sessions ON ItemLock_Session_Guid = Session_Guid\r\nWHERE ItemLock_Item_ID = {0}", itemId);
                // Looks up the session user holding a lock on the item directly through the
                // portal, outside the queued script. Errors are traced and 0 is returned.
                return Convert.ToInt64(dbScript.Portal.GetSQLValue(sql));
            }
            catch (Exception exception)
            {
                Trace.Error(exception, "Failed to retrieve blocking user");
            }

            return 0;
        }
    }
}
