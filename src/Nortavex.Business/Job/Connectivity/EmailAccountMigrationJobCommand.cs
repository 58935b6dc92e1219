/*
 * Converts legacy email account rows into external connector items (drop folder, POP3 and SMTP),
 * each with one connector user per account, and copies the check-spam flag onto existing Exchange
 * Web Services connector users. OnExecute loads the accounts once and passes the same table to
 * each step in a fixed order, posting progress from 0 to 100. A step runs only when the job engine
 * holds an entry for its connector's job code. Each step writes through its own transactional
 * script, so an exception in a later step leaves earlier steps committed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants.Activities;
using static Nortavex.Business.Constants.Connectivity;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.Connectivity
{
    public class EmailAccountMigrationJobCommand : JobCommandBase
    {
        /// <summary>
        /// These codes are compared with Dimension_Code of the job engine entry's processor job to
        /// decide which migrations apply.
        /// </summary>
        private const string dropFolderConnectorJobCode = "Connector.EmailProtocols.DropFolder";
        private const string pop3ConnectorJobCode       = "Connector.EmailProtocols.Pop3";
        private const string smtpConnectorJobCode       = "Connector.EmailProtocols.Smtp";

        private static readonly System.Diagnostics.TraceSource ts = new System.Diagnostics.TraceSource("Connectivity.Mail");

        public override void OnExecute()
        {
            try
            {
                // The table is read only once, so accounts attached by the drop folder step are
                // still in it when the POP3 and SMTP steps run.
                var emailAccounts = this.LoadAllEmailAccounts();
                this.UpdateJob("Migrating drop folder connector...", -1, -1, -1, 0, JobNotificationIcon.ID.OK);
                this.MigrateDropFolderConnector(emailAccounts);
                this.UpdateJob("Migrating POP3 connector...", -1, -1, -1, 25, JobNotificationIcon.ID.OK);
                this.MigratePop3Connector(emailAccounts);
                this.UpdateJob("Migrating SMTP connector...", -1, -1, -1, 50, JobNotificationIcon.ID.OK);
                this.MigrateSmtpConnector(emailAccounts);
                this.UpdateJob("Migrating Check spam property...", -1, -1, -1, 75, JobNotificationIcon.ID.OK);
                this.MigrateCheckSpamProperty();
                this.UpdateJob("Migration of email accounts finished.", -1, -1, -1, 100, JobNotificationIcon.ID.OK);
            }
            catch (Exception exception)
            {
                this.UpdateJob("Failed", -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                ts.Error1(exception, "Failed to migarte email accounts");
            }
        }

        /// <summary>
        /// Sets CustomBit02 on every connector user of an Exchange Web Services connector from its
        /// linked account's check-spam value, in one UPDATE.
        /// </summary>
        private void MigrateCheckSpamProperty()
        {
            using (var db = this.Portal.CreateTransactionalDBScript())
            {
                db.AddSQL(string.Format(@"UPDATE terpExternalConnectorsUsers
SET ExternalConnectorUser_CustomBit02 = EmailAccount_CheckSpam
FROM terpExternalConnectorsUsers
INNER JOIN terpEmailAccounts ON ExternalConnectorUser_EmailAccount_ID = EmailAccount_ID
INNER JOIN terpExternalConnectors ON ExternalConnectorUser_ExternalConnector_ID = ExternalConnector_ID
WHERE ExternalConnector_BOID = {0}",
Constants.Connectivity.Objects.ExchangeWebServicesConnector.Id));
                db.Execute();
            }
        }

        /// <summary>
        /// Returns only accounts that have no connector user on any of the five connector types, so
        /// an account already attached to one of them is left out.
        /// </summary>
        private Table LoadAllEmailAccounts() => this.Portal.GetTable(string.Format(@"SELECT * FROM terpEmailAccounts
WHERE NOT EXISTS (SELECT 1 FROM [terpExternalConnectorsUsers] 
INNER JOIN [terpExternalConnectors] ON [ExternalConnectorUser_ExternalConnector_ID] = [ExternalConnector_ID]
WHERE [ExternalConnectorUser_EmailAccount_ID] = [EmailAccount_ID]
AND [ExternalConnector_BOID] IN (
{0},
{1}, 
{2},
{3}, 
{4}))",
            Constants.Connectivity.Objects.ExchangeWebServicesConnector.Id,
            Constants.Connectivity.Objects.ImapConnector.Id,
            Constants.Connectivity.Objects.Pop3Connector.Id,
            Constants.Connectivity.Objects.DropFolderConnector.Id,
            Constants.Connectivity.Objects.SmtpConnector.Id));

        /// <summary>
        /// Reports whether at least one job engine entry uses the processor job with this code. The
        /// code is added to the SQL through CDBStr.
        /// </summary>
        private bool CheckJobExists(string jobCode)
        {
            var sql = "SELECT TOP 1 1 " + Environment.NewLine +
                      "FROM terpJobEngineEntries" + Environment.NewLine +
                      "INNER JOIN terpDimensions ON Dimension_ID = JobEngineEntry_ProcessorJob_ID" + Environment.NewLine +
                      "WHERE Dimension_Code=" + BW2GlobalModule.CDBStr(jobCode);
            return this.Portal.GetTable(sql).RowCount > 0;
        }

        /// <summary>
        /// Creates one drop folder connector for the registry drop path and attaches accounts to
        /// it. It does nothing when the drop folder job is missing, when there are no accounts or
        /// when no drop path is set.
        /// </summary>
        private void MigrateDropFolderConnector(Table emailAccounts)
        {
            if (!this.CheckJobExists(dropFolderConnectorJobCode))
            {
                return;
            }

            if (emailAccounts.RowCount == 0)
            {
                return;
            }

            var dropFolderPath = Constants.Activities.Registry.EmailDropPath.Value;
            if (string.IsNullOrEmpty(dropFolderPath))
            {
                return;
            }

            var allowedDomains = Constants.Activities.Registry.EmailDomains.Value;

            var defaultSmtpServer = Constants.Activities.Registry.DefaultSmtpServer.Value;
            // Default-server handling applies only when a default SMTP server is set and the SMTP
            // job exists. Because the address is non-empty here, CreateUri does not throw for
            // being empty.
            var setAdministratorMessage = !string.IsNullOrEmpty(defaultSmtpServer) && this.CheckJobExists(smtpConnectorJobCode);
            Uri defaultSmtpUri = null;
            if (setAdministratorMessage)
            {
                defaultSmtpUri = this.CreateUri(defaultSmtpServer);
            }

            // The connector is named after its drop path and is always created active.
            var dropFolderConnectorBi = this.Portal.CreateItem(Constants.Connectivity.Objects.DropFolderConnector.Guid, false);

            dropFolderConnectorBi.Properties["ExternalConnector_Name"].Value = dropFolderPath;
            dropFolderConnectorBi.Properties["ExternalConnector_Active"].Value = true;
            dropFolderConnectorBi.Properties["ExternalConnectorDropFolder_DropPath"].Value = dropFolderPath;
            dropFolderConnectorBi.Properties["ExternalConnectorDropFolder_Domains"].Value = allowedDomains;
            // The connector takes its SMTP settings from the first active account whose SMTP
            // server matches the default. If none matches, only an error is logged and migration
            // goes on without them.
            if (setAdministratorMessage && !this.SetSmtpSettings(dropFolderConnectorBi, emailAccounts, true))
            {
                ts.Error1("Failed to setup smtp server settings. Nobody uses default smtp server.");
            }

            var skippedEmailAccounts = new List<string>();

            // The connector, all its users and any notification go into one transactional script,
            // so they are saved together or not at all.
            using (var dbs = this.Portal.CreateTransactionalDBScript())
            {
                dropFolderConnectorBi.SaveToDBScript(dbs, false);
                for (var i = 0; i < emailAccounts.RowCount; i++)
                {
                    if (setAdministratorMessage)
                    {
                        var smtpAddress = emailAccounts.GetValueAsString(i, "EmailAccount_SMTPServer");
                        if (!string.IsNullOrEmpty(smtpAddress))
                        {
                            var smtpUri = this.CreateUri(smtpAddress);
                            if (!defaultSmtpUri.Equals(smtpUri) && emailAccounts.GetValueAsBoolean(i, "EmailAccount_Active"))
                            {
                                skippedEmailAccounts.Add(emailAccounts.GetValueAsString(i, "EmailAccount_Email"));
                                continue;
                            }
                        }
                    }

                    var account = dropFolderConnectorBi.CreateItem(Constants.Connectivity.Objects.DropFolderConnectorUser.Guid, false);
                    // The user points to the connector by GUID through ResolveID because the
                    // connector is created in this same script.
                    account.Properties["ExternalConnectorUser_ExternalConnector_ID"].Value = new ResolveID(dropFolderConnectorBi.GUID);
                    account.Properties["ExternalConnectorUser_User_ID"].Value = emailAccounts.GetValueAsInt64(i, "EmailAccount_Item_ID");
                    account.Properties["ExternalConnectorUser_EmailAccount_ID"].Value = emailAccounts.GetValueAsInt64(i, "EmailAccount_ID");
                    account.Properties["ExternalConnectorUser_Username"].Value = emailAccounts.GetValueAsString(i, "EmailAccount_Username");
                    account.Properties["ExternalConnectorUser_PasswordEncrypted"].Value = emailAccounts.GetValue(i, "EmailAccount_PasswordHash");
                    account.Properties["ExternalConnectorUser_PasswordSalt"].Value = emailAccounts.GetValue(i, "EmailAccount_Salt");
                    account.Properties["ExternalConnectorUser_Active"].Value = emailAccounts.GetValueAsBoolean(i, "EmailAccount_Active");
                    account.Properties["ExternalConnectorUser_CustomBit02"].Value = emailAccounts.GetValueAsBoolean(i, "EmailAccount_CheckSpam");
                    account.Properties["ExternalConnectorUser_CustomInteger01"].Value = emailAccounts.GetValueAsInt32(i, "EmailAccount_SpamLifetime");
                    account.SaveAndCloseToDBScript(dbs, false);
                }

                // The connector is saved before its users and closed after them.
                dropFolderConnectorBi.CloseToDBScript(dbs);
                if (skippedEmailAccounts.Any())
                {
                    // The notification is added to the same script, so it is stored only if the
                    // migration commits.
                    this.NotifyOnSkippedDropFolderAccounts(dbs, skippedEmailAccounts);
                }

                dbs.Execute();
            }
        }

        /// <summary>
        /// Creates one POP3 connector per distinct POP server and attaches each account that uses
        /// that server. Accounts with no POP server are ignored here.
        /// </summary>
        private void MigratePop3Connector(Table emailAccounts)
        {
            if (!this.CheckJobExists(pop3ConnectorJobCode))
            {
                return;
            }

            // Row indexes are grouped by normalised server Uri. For example, rows 0 and 2 on
            // "server1" and row 1 on "server2" give two connectors, one for rows 0 and 2 and one
            // for row 1.
            var servers = new Dictionary<Uri, List<int>>();
            for (var i = 0; i < emailAccounts.RowCount; i++)
            {
                var popServer = emailAccounts.GetValueAsString(i, "EmailAccount_POPServer");
                if (!string.IsNullOrEmpty(popServer))
                {
                    var uri = this.CreateUri(popServer);
                    if (!servers.ContainsKey(uri))
                        servers.Add(uri, new List<int>());
                    servers[uri].Add(i);
                }
            }

            // With no POP server in any row, no connector and no empty script are created.
            if (!servers.Any())
            {
                return;
            }

            using (var dbs = this.Portal.CreateTransactionalDBScript())
            {
                foreach (var users in servers.Values)
                {
                    // Server, port, authentication and secure protocol are taken from the first
                    // row of the group and shared by the whole connector.
                    var sharedSettingsValue = users.First();
                    var mwItem = this.Portal.CreateItem(Constants.Connectivity.Objects.Pop3Connector.Guid, false);
                    mwItem.Properties["ExternalConnectorMail_MailServer"].Value = emailAccounts.GetValueAsString(sharedSettingsValue, "EmailAccount_POPServer");
                    mwItem.Properties["ExternalConnectorMail_MailPort"].Value = emailAccounts.GetValueAsInt32(sharedSettingsValue, "EmailAccount_POPPort");
                    mwItem.Properties["ExternalConnectorMail_MailAuthentication_Dimension_ID"].Value = emailAccounts.GetValueAsInt64(sharedSettingsValue, "EmailAccount_POPAuthentication_Dimension_ID");
                    mwItem.Properties["ExternalConnectorMail_MailSecureProtocol"].Value = emailAccounts.GetValueAsInt32(sharedSettingsValue, "EmailAccount_POPSecureProtocol");
                    mwItem.Properties["ExternalConnector_Active"].Value = true;
                    mwItem.Properties["ExternalConnector_Name"].Value = emailAccounts.GetValueAsString(sharedSettingsValue, "EmailAccount_POPServer");
                    // Here SMTP settings come from the first active account in the whole table
                    // that has an SMTP server, not necessarily one in this group. If there is
                    // none, the connector gets no SMTP settings.
                    this.SetSmtpSettings(mwItem, emailAccounts, false);
                    mwItem.SaveToDBScript(dbs, false);

                    foreach (var userValue in users)
                    {
                        var account = mwItem.CreateItem(Constants.Connectivity.Objects.Pop3ConnectorUser.Guid, false);
                        account.Properties["ExternalConnectorUser_ExternalConnector_ID"].Value = new ResolveID(mwItem.GUID);
                        account.Properties["ExternalConnectorUser_User_ID"].Value = emailAccounts.GetValueAsInt64(userValue, "EmailAccount_Item_ID");
                        account.Properties["ExternalConnectorUser_EmailAccount_ID"].Value = emailAccounts.GetValueAsInt64(userValue, "EmailAccount_ID");
                        account.Properties["ExternalConnectorUser_Username"].Value = emailAccounts.GetValueAsString(userValue, "EmailAccount_Username");
                        account.Properties["ExternalConnectorUser_PasswordEncrypted"].Value = emailAccounts.GetValue(userValue, "EmailAccount_PasswordHash");
                        account.Properties["ExternalConnectorUser_PasswordSalt"].Value = emailAccounts.GetValue(userValue, "EmailAccount_Salt");
                        account.Properties["ExternalConnectorUser_Active"].Value = emailAccounts.GetValueAsBoolean(userValue, "EmailAccount_Active");
                        account.Properties["ExternalConnectorUser_CustomBit01"].Value = emailAccounts.GetValueAsBoolean(userValue, "EmailAccount_ReceiveOnly");
                        account.Properties["ExternalConnectorUser_CustomBit02"].Value = emailAccounts.GetValueAsBoolean(userValue, "EmailAccount_CheckSpam");
                        account.Properties["ExternalConnectorUser_CustomBit03"].Value = emailAccounts.GetValueAsBoolean(userValue, "EmailAccount_LeaveCopyOnServer");
                        account.Properties["ExternalConnectorUser_CustomInteger01"].Value = emailAccounts.GetValueAsInt32(userValue, "EmailAccount_SpamLifetime");
                        account.SaveAndCloseToDBScript(dbs, false);
                    }

                    mwItem.CloseToDBScript(dbs);
                }

                dbs.Execute();
            }
        }

        private Uri CreateUri(string uriAddress)
        {
            if (string.IsNullOrEmpty(uriAddress))
            {
                throw new ArgumentNullException(nameof(uriAddress));
            }

            if (Uri.IsWellFormedUriString(uriAddress, UriKind.Absolute))
            {
                return new Uri(uriAddress);
            }

            uriAddress = "http://" + uriAddress;
            if (Uri.IsWellFormedUriString(uriAddress, UriKind.Absolute))
            {
                return new Uri(uriAddress);
            }

            throw new ArgumentException(nameof(uriAddress));
        }

        private void MigrateSmtpConnector(Table emailAccounts)
        {
            // SMTP-only connectors are created only when the SMTP job exists and the drop folder
            // job does not.
            if (!this.CheckJobExists(smtpConnectorJobCode) || this.CheckJobExists(dropFolderConnectorJobCode))
            {
                return;
            }

            var servers = new Dictionary<Uri, List<int>>();
            for (var i = 0; i < emailAccounts.RowCount; i++)
            {
                var popServer = emailAccounts.GetValueAsString(i, "EmailAccount_POPServer");
                var smtpServer = emailAccounts.GetValueAsString(i, "EmailAccount_SMTPServer");
                // Only accounts with an SMTP server and no POP server are taken, so accounts
                // already handled by the POP3 step are not migrated twice.
                if (string.IsNullOrEmpty(popServer) && !string.IsNullOrEmpty(smtpServer))
                {
                    var uri = this.CreateUri(smtpServer);
                    if (!servers.ContainsKey(uri))
                        servers.Add(uri, new List<int>());
                    servers[uri].Add(i);
                }
            }

            if (!servers.Any())
            {
                return;
            }

            using (var dbs = this.Portal.CreateTransactionalDBScript())
            {
                foreach (var users in servers.Values)
                {
                    var sharedSettingsValue = users.First();
                    var mwItem = this.Portal.CreateItem(Constants.Connectivity.Objects.SmtpConnector.Guid, false);
                    // Unlike the POP3 step, SMTP settings come from the group's own first row,
                    // which is the same server the group was keyed on.
                    this.SetSmtpSettings(mwItem, emailAccounts, sharedSettingsValue);

                    mwItem.Properties["ExternalConnector_Active"].Value = true;
                    mwItem.Properties["ExternalConnector_Name"].Value = emailAccounts.GetValueAsString(sharedSettingsValue, "EmailAccount_SMTPServer");
                    mwItem.SaveToDBScript(dbs, false);

                    foreach (var userValue in users)
                    {
                        var account = mwItem.CreateItem(Constants.Connectivity.Objects.SmtpConnectorUser.Guid, false);
                        account.Properties["ExternalConnectorUser_ExternalConnector_ID"].Value = new ResolveID(mwItem.GUID);
                        account.Properties["ExternalConnectorUser_User_ID"].Value = emailAccounts.GetValueAsInt64(userValue, "EmailAccount_Item_ID");
                        account.Properties["ExternalConnectorUser_EmailAccount_ID"].Value = emailAccounts.GetValueAsInt64(userValue, "EmailAccount_ID");
                        account.Properties["ExternalConnectorUser_Username"].Value = emailAccounts.GetValueAsString(userValue, "EmailAccount_Username");
                        account.Properties["ExternalConnectorUser_PasswordEncrypted"].Value = emailAccounts.GetValue(userValue, "EmailAccount_PasswordHash");
                        account.Properties["ExternalConnectorUser_PasswordSalt"].Value = emailAccounts.GetValue(userValue, "EmailAccount_Salt");
                        account.Properties["ExternalConnectorUser_Active"].Value = emailAccounts.GetValueAsBoolean(userValue, "EmailAccount_Active");
                        account.Properties["ExternalConnectorUser_CustomInteger01"].Value = emailAccounts.GetValueAsInt32(userValue, "EmailAccount_SpamLifetime");

                        account.SaveAndCloseToDBScript(dbs, false);
                    }

                    mwItem.CloseToDBScript(dbs);
                }

                dbs.Execute();
            }
        }

        /// <summary>
        /// Builds an administrator notification that lists the skipped addresses, joined by ", ",
        /// under localized keys. It is written into the caller's script rather than sent straight
        /// away.
        /// </summary>
        private void NotifyOnSkippedDropFolderAccounts(DBScript dbs, List<string> skippedEmailAccounts)
        {
            var subject = new LocalizableMessage("DropFolderMigrationSkippedSubject");
            var details = new LocalizableMessage("DropFolderMigrationSkippedDetails");
            details.SetString("emails", string.Join(", ", skippedEmailAccounts));
            var par = new NotificationParameters(default(Nortavex.ObjectModel.ItemUniqueId), subject, details);
            var service = Nortavex.ContainerFactory.GetItem<INotificationService>();
            service.TryCreateSystemAdministratorNotification(dbs, par);
        }

        /// <summary>
        /// Copies SMTP settings from the first active account that has an SMTP server and returns
        /// true, or returns false if no account qualifies. When checkDefaultSmtpUri is true, the
        /// account's server must also equal the registry default after normalisation. In that case
        /// an empty default makes CreateUri throw.
        /// </summary>
        private bool SetSmtpSettings(BusinessItem dropFolderConnectorBi, Table emailAccounts, bool checkDefaultSmtpUri)
        {
            Uri defaultSmtpUri = null;
            if (checkDefaultSmtpUri)
            {
                var defaultSmtpAddress = Constants.Activities.Registry.DefaultSmtpServer.Value;
                defaultSmtpUri = this.CreateUri(defaultSmtpAddress);
            }

            for (var i = 0; i < emailAccounts.RowCount; i++)
            {
                if (emailAccounts.GetValueAsBoolean(i, "EmailAccount_Active"))
                {
                    var smtpServer = emailAccounts.GetValueAsString(i, "EmailAccount_SMTPServer");
                    if (!string.IsNullOrEmpty(smtpServer))
                    {
                        // A non-matching server moves on to the next row, so a later matching
                        // account can still supply the settings.
                        if (checkDefaultSmtpUri)
                        {
                            var smtpUri = this.CreateUri(smtpServer);
                            if (!defaultSmtpUri.Equals(smtpUri))
                            {
                                continue;
                            }
                        }

                        this.SetSmtpSettings(dropFolderConnectorBi, emailAccounts, i);
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Copies the four SMTP connection fields of row i onto the connector.
        /// </summary>
        private void SetSmtpSettings(BusinessItem connectorBi, Table emailAccounts, int i)
        {
            connectorBi.Properties["ExternalConnectorMail_SmtpServer"].Value = emailAccounts.GetValueAsString(i, "EmailAccount_SmtpServer");
            connectorBi.Properties["ExternalConnectorMail_SmtpPort"].Value = emailAccounts.GetValueAsInt32(i, "EmailAccount_SMTPPort");
            connectorBi.Properties["ExternalConnectorMail_SmtpAuthentication_Dimension_ID"].Value = emailAccounts.GetValueAsInt64(i, "EmailAccount_SMTPAuthentication_Dimension_ID");
            connectorBi.Properties["ExternalConnectorMail_SmtpSecureProtocol"].Value = emailAccounts.GetValueAsInt32(i, "EmailAccount_SMTPSecureProtocol");
        }
    }
}
