/*
 * Set of recipient accounts keyed by normalized email: the address is trimmed and lower-cased with
 * the invariant culture, so lookups ignore case and surrounding spaces. Adding a second account
 * with the same normalized email throws.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace Nortavex.Connector.Portal.Settings
{
    public class RecipientEmailAccounts : IEnumerable<RecipientEmailAccount>
    {
        private readonly Dictionary<string, RecipientEmailAccount> emailAccounts;

        public RecipientEmailAccounts()
        {
            emailAccounts = new Dictionary<string, RecipientEmailAccount>();
        }

        private string ConvertEmailToKey(string email)
        {
            // A blank or whitespace email throws ArgumentNullException, also from Contains and
            // GetByEmail. " Sales " and "sales" map to the same key.
            if (string.IsNullOrWhiteSpace(email))
                throw new ArgumentNullException(nameof(email));

            return email.Trim().ToLower(CultureInfo.InvariantCulture);
        }

        public void Add(RecipientEmailAccount emailAccount)
        {
            if (emailAccount == null)
            { 
                throw new ArgumentException($"{nameof(emailAccount)}");
            }

            var emailKey = ConvertEmailToKey(emailAccount.Email);
            // Contains normalizes the key again, which leaves an already normalized key unchanged.
            if (Contains(emailKey))
            {
                throw new InvalidOperationException("Duplicate email account in external connectors. Duplicate email: " + emailKey);
            }

            emailAccounts.Add(emailKey, emailAccount);
        }

        public bool Contains(string email)
        {
            return emailAccounts.ContainsKey(ConvertEmailToKey(email));
        }

        public RecipientEmailAccount GetByEmail(string email)
        {
            // The indexer throws KeyNotFoundException for an unknown email, so check Contains
            // first when the email may be absent.
            return emailAccounts[ConvertEmailToKey(email)];
        }

        public IEnumerator<RecipientEmailAccount> GetEnumerator()
        {
            // Enumeration follows the dictionary's value order, which is not guaranteed to be
            // insertion order.
            return emailAccounts.Values.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return emailAccounts.Values.GetEnumerator();
        }
    }
}
