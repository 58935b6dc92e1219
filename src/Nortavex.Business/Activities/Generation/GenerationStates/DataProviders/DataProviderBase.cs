/*
 * Defines the values a generation step reads about its source item, plus a base class that keeps
 * them in protected fields set by each subclass constructor. The language is looked up from the
 * first nonzero of contact, account and employee. Email and phone recipients are queried from the
 * database with the same precedence on every call, so they are never cached. Project-account and
 * activity ids are 0 unless a subclass overrides them.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.Business.Common;

namespace Nortavex.Business.Activities.Generation.GenerationStates.DataProviders
{
    public interface IDataProvider
    {
        long GetId();
        long GetLanguageId();
        long GetAccountId();
        long GetAccountContactId();
        long GetPersonnelId();
        long GetProjectId();

        IEnumerable<string> GetSmsTo();
        string GetPhoneNumber();
        IEnumerable<string> GetEmailTo();
        long GetProjectAccountId();

        long GetActivityId();
        long GetActivityItemId();
    }

    public abstract class DataProviderBase : IDataProvider
    {
        protected readonly Portal portal;
        /// <summary>
        /// Set by subclass constructors and returned unchanged by the getters; 0 stands for no
        /// linked record.
        /// </summary>
        protected long id, languageId, accountId, accountContactId, personnelId, projectId;

        public DataProviderBase(Portal portal)
        {
            this.portal = portal;
        }

        public long GetId() => id;

        public long GetLanguageId() => languageId;

        public long GetAccountId() => accountId;

        public long GetAccountContactId() => accountContactId;

        public long GetPersonnelId() => personnelId;

        public long GetProjectId() => projectId;

        /// <summary>
        /// Only the first nonzero id in the order contact, account, employee is asked, even if that
        /// record has no language number. For example, contact 5 and account 9 asks only about 5.
        /// No number found, or all ids 0, gives 0.
        /// </summary>
        protected virtual long CalculateLanguageId(long accountId, long accountContactId, long personnelId)
        {
            var languageService = ContainerFactory.GetItem<ILanguageService>();

            int? languageNumber = null;

            if (accountContactId != 0)
            {
                languageNumber = languageService.GetItemLanguageNumber(accountContactId);
            }
            else if (accountId != 0)
            {
                languageNumber = languageService.GetItemLanguageNumber(accountId);
            }
            else if (personnelId != 0)
            {
                languageNumber = languageService.GetItemLanguageNumber(personnelId);
            }

            if (!languageNumber.HasValue)
            {
                return 0;
            }

            return portal.ConvertLanguageNumberToLanguageId(languageNumber.Value);
        }

        protected virtual IEnumerable<string> CalculateEmailTo(long accountId, long accountContactId, long personnelId)
        {
            // With all three ids 0, the query is skipped and no recipient is returned.
            if (accountId == 0 && accountContactId == 0 && personnelId == 0)
            {
                return Enumerable.Empty<string>();
            }

            // The single-row VALUES source keeps at least one result row even when no join
            // matches, in which case the CASE yields an empty string. The ids are formatted into
            // the SQL text as numbers.
            var query = string.Format(@"SELECT CASE 
WHEN (AccountContact_Email1 <> '') THEN AccountContact_Email1 
WHEN (Account_Email1 <> '') THEN Account_Email1 
WHEN (Personnel_Default_EmailAccount_ID IS NOT NULL) THEN EmailAccount_Email 
ELSE '' END AS EmailAddress
FROM (VALUES (NULL)) t1 (c1)
LEFT OUTER JOIN  terpAccounts ON Account_ID = {0}
LEFT OUTER JOIN terpAccountsContacts ON AccountContact_ID = {1}
LEFT OUTER JOIN terpPersonnels ON Personnel_Active = 1 AND Personnel_ID = {2}
LEFT OUTER JOIN terpEmailAccounts ON Personnel_Default_EmailAccount_ID = EmailAccount_ID", accountId, accountContactId, personnelId);

            var t = portal.GetTable(query);
            if (t.RowCount == 0)
            {
                return Enumerable.Empty<string>();
            }

            // Only the first row is used, so the list has exactly one entry, which is an empty
            // string when no source has an address.
            return new List<string> { t.GetValueAsString(0, "EmailAddress") };
        }

        /// <summary>
        /// One query returns the first non-empty landline and the first non-empty mobile, each
        /// checked in the order contact, account, active employee, so the two may come from
        /// different records.
        /// </summary>
        protected virtual PhoneNumbers CalculatePhoneNumbers()
        {
            var query = string.Format(@"SELECT CASE 
WHEN (AccountContact_Phone1 <> '') THEN AccountContact_Phone1 
WHEN (Account_Phone1 <> '') THEN Account_Phone1
WHEN (Personnel_Phone1 <> '') THEN Personnel_Phone1
ELSE '' END AS PhoneNumber 
, CASE 
WHEN (AccountContact_Mobile1 <> '') THEN AccountContact_Mobile1
WHEN (Account_Mobile1 <> '') THEN Account_Mobile1
WHEN (Personnel_Mobile1 <> '') THEN Personnel_Mobile1 
ELSE '' END AS MobilePhoneNumber
FROM (VALUES (NULL)) t1 (c1)
LEFT OUTER JOIN  terpAccounts ON Account_ID = {0}
LEFT OUTER JOIN terpAccountsContacts ON AccountContact_ID = {1}
LEFT OUTER JOIN terpPersonnels ON Personnel_Active = 1 AND Personnel_ID = {2}
LEFT OUTER JOIN terpEmailAccounts ON Personnel_Default_EmailAccount_ID = EmailAccount_ID", accountId, accountContactId, personnelId);

            var t = portal.GetTable(query);
            if (t.RowCount == 0)
            {
                return new PhoneNumbers(null, null);
            }

            return new PhoneNumbers(t.GetValueAsString(0, "PhoneNumber"), t.GetValueAsString(0, "MobilePhoneNumber"));
        }

        /// <summary>
        /// Prefers the landline and falls back to the mobile value, which can be empty, or null
        /// when the query returned no row.
        /// </summary>
        protected virtual string CalculatePhoneNumber()
        {
            var pn = CalculatePhoneNumbers();
            if (!string.IsNullOrEmpty(pn.PhoneNumber))
            {
                return pn.PhoneNumber;
            }

            return pn.MobileNumber;
        }

        /// <summary>
        /// Returns the mobile number as the sole SMS recipient, or nothing when it is empty; each
        /// call reruns the phone query.
        /// </summary>
        protected virtual IEnumerable<string> CalculateSmsTo()
        {
            var pn = CalculatePhoneNumbers();
            if (string.IsNullOrEmpty(pn.MobileNumber))
            {
                return Enumerable.Empty<string>();
            }

            return new List<string> { pn.MobileNumber };
        }

        public virtual IEnumerable<string> GetSmsTo()
        {
            return CalculateSmsTo();
        }

        public virtual string GetPhoneNumber()
        {
            return CalculatePhoneNumber();
        }

        public virtual IEnumerable<string> GetEmailTo()
        {
            return CalculateEmailTo(accountId, accountContactId, personnelId);
        }

        /// <summary>
        /// Defaults for providers that have no project account or source activity;
        /// ActivityDataProvider overrides the two activity ids.
        /// </summary>
        public virtual long GetProjectAccountId()
        {
            return 0;
        }

        public virtual long GetActivityId()
        {
            return 0;
        }

        public virtual long GetActivityItemId()
        {
            return 0;
        }

        /// <summary>
        /// Landline and mobile number taken from one query row; both are null when the query
        /// returns no rows.
        /// </summary>
        public struct PhoneNumbers
        {
            public readonly string PhoneNumber, MobileNumber;

            public PhoneNumbers(string phoneNumber, string mobileNumber)
            {
                PhoneNumber = phoneNumber;
                MobileNumber = mobileNumber;
            }
        }
    }
}
