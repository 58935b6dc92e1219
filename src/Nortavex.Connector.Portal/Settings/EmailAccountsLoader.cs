/*
 * Loads the active email accounts linked to one external connector with three queries in one call:
 * the accounts, their copy-to accounts and their plain copy-to addresses. The two copy-to results
 * are grouped by source account id into lookups and attached to each account row. The accounts are
 * then gathered into a RecipientEmailAccounts set keyed by email. A non-zero account id narrows
 * all three queries to that account.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Connector.Portal.Extensions;

namespace Nortavex.Connector.Portal.Settings
{
    public class EmailAccountsLoader
    {
        private readonly OblaTec.BW2Browser.Portal portal;

        public EmailAccountsLoader(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        public RecipientEmailAccounts LoadRecipientEmailAccounts(long externalConnectorId)
        {
            // Account id 0 means no account filter, so every active account of the connector is
            // loaded.
            return GetActiveRecipientEmailAccounts(0, externalConnectorId);
        }

        public EmailAccount LoadEmailAccount(long emailAccountId, long externalConnectorId)
        {
            // Single throws when the filtered set holds no account with this id, for example when
            // it is inactive or linked to another connector.
            return GetActiveRecipientEmailAccounts(emailAccountId, externalConnectorId)
                .Single(emailAccount => emailAccount.Id == emailAccountId);
        }

        private RecipientEmailAccounts GetActiveRecipientEmailAccounts(long emailAccountId, long externalConnectorId)
        {
            // A connector id of 0 is rejected up front because the main query filters on it.
            if (externalConnectorId == 0)
            {
                throw new ArgumentException("ExternalConnectorId cannot be equal to 0");
            }

            // The WHERE condition on the connector column drops rows where the LEFT JOIN found no
            // connector user, so only accounts linked to this connector remain. CustomBit02 is
            // read as CheckSpam below.
            var emailAccountsCommand = $@"
SELECT
EmailAccount_ID, EmailAccount_Email, EmailAccount_AutoReply,
EmailAccount_Private_Dimension_ID,
EmailAccount_Item_ID, EmailAccount_Item_BOID,
ExternalConnectorUser_ExternalConnector_ID, ExternalConnectorUser_CustomBit02
FROM terpEmailAccounts 
LEFT JOIN terpExternalConnectorsUsers ON ExternalConnectorUser_EmailAccount_ID = EmailAccount_ID 
WHERE EmailAccount_Active=1
AND ExternalConnectorUser_ExternalConnector_ID = {externalConnectorId}";

            // Only active destinations are kept, and a destination sharing the source's item id is
            // excluded. Without an account id this query covers all sources, not only this
            // connector's.
            var copyToEmailAccountsCommand = 
@"
        SELECT EmailAccountBCC_EmailAccount_ID, EmailAccountBCC_CopyTo_EmailAccount_ID,
destinationEmailAccounts.EmailAccount_Email, destinationEmailAccounts.EmailAccount_AutoReply,
destinationEmailAccounts.EmailAccount_Private_Dimension_ID,
destinationEmailAccounts.EmailAccount_Item_ID, destinationEmailAccounts.EmailAccount_Item_BOID
        FROM terpEmailAccountsBCCs
        JOIN terpEmailAccounts sourceEmailAccounts ON sourceEmailAccounts.EmailAccount_ID = EmailAccountBCC_EmailAccount_ID
        JOIN terpEmailAccounts destinationEmailAccounts ON destinationEmailAccounts.EmailAccount_ID = EmailAccountBCC_CopyTo_EmailAccount_ID
        WHERE destinationEmailAccounts.EmailAccount_Active = 1 
        AND destinationEmailAccounts.EmailAccount_Item_ID <> sourceEmailAccounts.EmailAccount_Item_ID";

            // Plain addresses are the BCC rows without a destination account; DISTINCT drops
            // repeated source and address pairs.
            var copyToEmailsCommand = 
@"SELECT DISTINCT EmailAccountBCC_EmailAccount_ID, EmailAccountBCC_CopyTo_Email
        FROM terpEmailAccountsBCCs
        WHERE EmailAccountBCC_CopyTo_EmailAccount_ID IS NULL";

            // Each query already ends in a WHERE clause, so the filter can be appended with AND.
            if (emailAccountId != 0)
            {
                emailAccountsCommand += $" AND EmailAccount_ID = {emailAccountId}";
                copyToEmailAccountsCommand += $" AND EmailAccountBCC_EmailAccount_ID = {emailAccountId}";
                copyToEmailsCommand += $" AND EmailAccountBCC_EmailAccount_ID = {emailAccountId}";
            }

            // The tables come back in command order: 0 holds the accounts, 1 the copy-to accounts
            // and 2 the copy-to addresses.
            var tables = portal.GetTablesNoCacheUpdate(emailAccountsCommand, copyToEmailAccountsCommand, copyToEmailsCommand);

            // Maps each source account id to its destination accounts. The destination id comes
            // from the BCC row and the other fields from the joined destination. These nested
            // accounts keep CheckSpam false and their own copy-to lists null.
            var copToEmailAccounts = tables[1].ToEnumerable(rowValueFunc =>
                new
                {
                    Id = Convert.ToInt64(rowValueFunc("EmailAccountBCC_EmailAccount_ID")),
                    EmailAccount = new RecipientEmailAccount()
                    {
                        Id = Convert.ToInt64(rowValueFunc("EmailAccountBCC_CopyTo_EmailAccount_ID")),
                        Email = Convert.ToString(rowValueFunc("EmailAccount_Email")),
                        IsAutoReplyEnabled = Convert.ToBoolean(rowValueFunc("EmailAccount_AutoReply")),
                        EmailPrivateId = Convert.ToInt64(rowValueFunc("EmailAccount_Private_Dimension_ID")),
                        ItemId = Convert.ToInt64(rowValueFunc("EmailAccount_Item_ID")),
                        ItemBoid = Convert.ToInt64(rowValueFunc("EmailAccount_Item_BOID"))
                    }
                })
                .GroupBy(g => g.Id)
                .ToDictionary(k => k.Key, v => v.Select(s=>s.EmailAccount).Distinct().ToList());

            // Maps each source account id to its plain copy-to addresses.
            var copyToEmails = tables[2].ToEnumerable(rowValueFunc =>
                new
                {
                    Id = Convert.ToInt64(rowValueFunc("EmailAccountBCC_EmailAccount_ID")),
                    Email = Convert.ToString(rowValueFunc("EmailAccountBCC_CopyTo_Email"))
                })
                .GroupBy(g => g.Id)
                .ToDictionary(k => k.Key, v => v.Select(s => s.Email).ToList());

            // Accounts with no copy-to entries get null from GetValueOrDefault, which is replaced
            // by empty lists, so the top-level accounts never carry null lists. This projection is
            // lazy and only runs in the loop below.
            var connectorEmailAccounts = tables[0].ToEnumerable(rowValueFunc => new RecipientEmailAccount()
            {
                Id = Convert.ToInt64(rowValueFunc("EmailAccount_ID")),
                Email = Convert.ToString(rowValueFunc("EmailAccount_Email")),
                IsAutoReplyEnabled = Convert.ToBoolean(rowValueFunc("EmailAccount_AutoReply")),
                EmailPrivateId = Convert.ToInt64(rowValueFunc("EmailAccount_Private_Dimension_ID")),
                ItemId = Convert.ToInt64(rowValueFunc("EmailAccount_Item_ID")),
                ItemBoid = Convert.ToInt64(rowValueFunc("EmailAccount_Item_BOID")),
                CheckSpam = Convert.ToBoolean(rowValueFunc("ExternalConnectorUser_CustomBit02")),
                CopyToEmails = copyToEmails.GetValueOrDefault(Convert.ToInt64(rowValueFunc("EmailAccount_ID"))) ?? new List<string>(),
                CopyToEmailAccounts = copToEmailAccounts.GetValueOrDefault(Convert.ToInt64(rowValueFunc("EmailAccount_ID"))) ?? new List<RecipientEmailAccount>()
            });

            var recipientEmailAccounts = new RecipientEmailAccounts();

            // Add throws on a blank email or on a duplicate email that differs only in case or
            // surrounding spaces, and that aborts the whole load.
            foreach (var emailAccount in connectorEmailAccounts)
            {
                recipientEmailAccounts.Add(emailAccount);
            }

            return recipientEmailAccounts;
        }
    }
}
