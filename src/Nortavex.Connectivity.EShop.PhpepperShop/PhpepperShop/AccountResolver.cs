/*
 * Maps a key sent by the shop to an account, and where possible a contact, by looking the key up
 * in two configurable mapping columns with one SQL query. The constructor fixes the column names
 * and Resolve runs the lookup. Resolve returns a Result whose zero account id means no match, and
 * throws a localizable exception instead of picking one when the key is ambiguous.
 */
using System;
using System.Text;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    //This class is responsible for identifying accounts and contacts imported from shop in Nortavex ecosystem.
    public class AccountResolver
    {
        /// <summary>
        /// Column in the contact tables that holds the shop key; Resolve writes this name into the
        /// SQL text as given, not as a parameter.
        /// </summary>
        public string AccountKeyColumnName { get; }
        public string ContactKeyColumnName { get; }

        /// <summary>
        /// Both names must be non-empty, because Resolve concatenates them into its query.
        /// </summary>
        public AccountResolver(string accountKeyColumnName, string contactKeyColumnName)
        {
            if (string.IsNullOrEmpty(accountKeyColumnName) || string.IsNullOrEmpty(contactKeyColumnName))
            {
                throw new ArgumentException("Account and contact key columns should be defined for Account Resolver");
            }

            this.AccountKeyColumnName = accountKeyColumnName;
            this.ContactKeyColumnName = contactKeyColumnName;
        }

        //Resolves the account reference for specified key. The key sent by shop is searched in the contact and account mapping columns.
        public Result Resolve(Portal p, string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentNullException(nameof(key));
            }

            StringBuilder sb = new StringBuilder();
            // First branch: contact rows whose key column equals the shop key, returning the
            // contact's account together with the contact id.
            sb.Append("SELECT AccountContact_Account_ID AS Account_ID, AccountContact_ID, ").Append(ContactKeyColumnName).AppendLine();
            sb.AppendLine("FROM terpAccountsContacts JOIN terpAccountsContacts2 ON AccountContact_ID = AccountContact2_ID");
            sb.Append("WHERE ").Append(ContactKeyColumnName).Append(" = ");
            sb.AppendLine(BW2GlobalModule.CDBStr(key));
            // Second branch: accounts matched directly on their own key column, carrying a NULL
            // contact id. UNION merges both branches and drops identical rows.
            sb.AppendLine("UNION");
            sb.Append("SELECT Account_ID, NULL AS AccountContact_ID, ").Append(AccountKeyColumnName).AppendLine();
            sb.AppendLine("FROM terpAccounts JOIN terpAccounts2 ON Account_ID = Account2_ID");
            sb.Append("WHERE ").Append(AccountKeyColumnName).Append(" = ");
            sb.AppendLine(BW2GlobalModule.CDBStr(key));

            var ruleResult = p.GetTableNoCacheUpdate(sb.ToString());

            // Both ids stay zero when no row matches, which makes Result.HasValue false for the
            // caller.
            var accountId = 0L;
            var contactId = 0L;

            if (ruleResult.RowCount > 0)
            {
                accountId = Convert.ToInt64(ruleResult.GetValue(0, 0));
                contactId = Convert.ToInt64(ruleResult.GetValue(0, 1));

                // A key found on two contacts, or on a contact and an account, yields several
                // rows. The first two rows are quoted in the message and the call fails rather
                // than choosing one.
                if (ruleResult.RowCount > 1)
                {
                    var e = new LocalizableException(null, "Shop key [{key}] cannot be uniquely resolved. Found [{count}] matches: [{account1:Medium}] [{contact1:Medium}], [{account2:Medium}] [{contact2:Medium}] ....");
                    e.LocalizableMessage.SetString("key", key);
                    e.LocalizableMessage.SetInt32("count", ruleResult.RowCount);
                    e.LocalizableMessage.SetId("account1", accountId);
                    e.LocalizableMessage.SetId("contact1", contactId);
                    e.LocalizableMessage.SetId("account2", Convert.ToInt64(ruleResult.GetValue(1, 0)));
                    e.LocalizableMessage.SetId("contact2", Convert.ToInt64(ruleResult.GetValue(1, 1)));
                    throw e;
                }
            }
            return new Result(accountId, contactId);
        }

        public void Register(long accountId, long contactId, string key) { }

        public struct Result
        {
            public readonly long AccountId;
            public readonly long ContactId;
            /// <summary>
            /// Only the account id decides whether a match exists; a contact id on its own does not
            /// count.
            /// </summary>
            public bool HasValue => AccountId != 0;

            public Result(long accountId, long contactId)
            {
                this.AccountId = accountId;
                this.ContactId = contactId;
            }
        }
    }
}
