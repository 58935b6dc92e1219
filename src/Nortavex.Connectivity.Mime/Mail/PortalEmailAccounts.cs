/*
 * Loads every active row of terpEmailAccounts into a dictionary keyed by the trimmed, lower-cased
 * address, then answers lookups and enumeration from that snapshot. Load always queries the
 * database. Contains and GetByEmail normalize their argument the same way Add does, so lookups
 * ignore surrounding whitespace and letter case. The instance is built only inside LoadFromDb, and
 * nothing in the class changes it afterwards.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business;

namespace Nortavex.Connectivity.Mime.Mail
{
    internal class PortalEmailAccounts : IEnumerable<PortalEmailAccount>
    {
        Dictionary<string, PortalEmailAccount> emailAccounts;

        private PortalEmailAccounts()
        {
            emailAccounts = new Dictionary<string, PortalEmailAccount>();
        }
        /// <summary>
        /// Загружает все email-аккаунты из базы
        /// </summary>
        /// <remarks>Всегда работает с базой. Данные аккаунтов <bt>не</bt> кэшируются.</remarks>
        public static PortalEmailAccounts Load(OblaTec.BW2Browser.Portal portal)
        {
            return LoadFromDb(portal);
        }

        static PortalEmailAccounts LoadFromDb(OblaTec.BW2Browser.Portal portal)
        {
            var emailAccounts = new PortalEmailAccounts();

            var dataTable = portal.GetTable(@"SELECT EmailAccount_ID, EmailAccount_Item_ID, EmailAccount_Item_BOID
, EmailAccount_Email, EmailAccount_Reply_VCard_ID, EmailAccount_VCard_ID
FROM terpEmailAccounts
WHERE EmailAccount_Active = 1");
            // Each row goes through Add, so two things abort the whole load: a blank address
            // throws ArgumentNullException, and two addresses that differ only in case or
            // surrounding spaces make Dictionary.Add throw.
            for (var i = 0; i < dataTable.RowCount; i++)
            {
                var emailAccount = new PortalEmailAccount()
                {
                    Id = Convert.ToInt64(dataTable.GetValue(i, "EmailAccount_ID")),
                    ItemId = Convert.ToInt64(dataTable.GetValue(i, "EmailAccount_Item_ID")),
                    ItemBoid = Convert.ToInt64(dataTable.GetValue(i, "EmailAccount_Item_BOID")),
                    Email = Convert.ToString(dataTable.GetValue(i, "EmailAccount_Email")),
                    VisitCardId = Convert.ToInt64(dataTable.GetValue(i, "EmailAccount_VCard_ID")),
                    ReplyVisitCardId = Convert.ToInt64(dataTable.GetValue(i, "EmailAccount_Reply_VCard_ID"))
                };
                emailAccounts.Add(emailAccount);
            }

            return emailAccounts;
        }

        string ConvertEmailToKey(string email)
        {
            if (string.IsNullOrWhiteSpace(email))
            {
                throw new ArgumentNullException(nameof(email));
            }

            return email.Trim().ToLower(CultureInfo.InvariantCulture);
        }

        void Add(PortalEmailAccount emailAccount)
        {
            if (emailAccount == null)
            {
                throw new ArgumentException(nameof(emailAccount));
            }

            emailAccounts.Add(ConvertEmailToKey(emailAccount.Email), emailAccount);
        }

        public bool Contains(string email)
        {
            // Contains throws, rather than returning false, for a null or whitespace address,
            // because the key conversion runs before the lookup.
            return emailAccounts.ContainsKey(ConvertEmailToKey(email));
        }

        /// <summary>
        /// Возвращает email-аккаунт по заданному адресу
        /// </summary>
        /// <param name="email">email-адрес</param>
        /// <exception cref="System.Collections.Generic.KeyNotFoundException">был задан не существующий в базе <paramref name="email"/></exception>
        public PortalEmailAccount GetByEmail(string email)
        {
            return emailAccounts[ConvertEmailToKey(email)];
        }

        #region IEnumerable

        public IEnumerator<PortalEmailAccount> GetEnumerator()
        {
            // Enumerates the dictionary's values, whose order is not guaranteed to follow the
            // query's row order.
            return emailAccounts.Values.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return emailAccounts.Values.GetEnumerator();
        }

        #endregion IEnumerable
    }
}
