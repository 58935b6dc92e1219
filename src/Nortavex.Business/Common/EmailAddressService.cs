/*
 * Finds an e-mail address for a portal item by trying several sources in a fixed order, and
 * returns the first one that reports success. Employees and external employees are looked up
 * through their linked e-mail accounts in the cache, and teams the same way. Any item then falls
 * back to cached properties whose names end in an e-mail suffix, and finally to opening the item
 * read-only and reading matching properties. Each Try method sets the address to null and returns
 * false when its source does not apply or yields nothing. The only shared state is the portal
 * given to the constructor.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Accounts.Objects;
using static Nortavex.Business.Constants.Activities.Objects;
using static Nortavex.Business.Constants.Organization.Objects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public class EmailAddressService : IEmailAddressService
    {
        /// <summary>
        /// Holds the suffixes "_Email1" through "_Email10" plus "_Email". A property name matches
        /// if it ends with any of them, ignoring case, so "Contact_EMAIL2" matches. Properties are
        /// still read in their own order, not in suffix order.
        /// </summary>
        private static readonly string[] EmailPropertyNameEndings = Enumerable.Range(1, 10).Select(i => $"_Email{i}")
            .Union(new[] { "_Email" }).ToArray();

        private readonly Portal portal;

        public EmailAddressService(Portal portal)
        {
            this.portal = portal;
        }

        public string GetItemEmailAddress(long id)
        {
            return GetItemEmailAddress(new ItemUniqueId(id, portal.GetItemBOID(id)));
        }

        public string GetItemEmailAddress(ItemUniqueId uniqueId)
        {
            // An empty id is a caller error, while a non-empty id whose Id is zero simply yields
            // null.
            if (uniqueId.IsEmpty)
            {
                throw new ArgumentException($"{nameof(uniqueId)} cannot be empty");
            }

            if (uniqueId.Id == 0)
            {
                return null;
            }

            // Employee and team types match on the first or second step. If no account is selected
            // for them, they still fall through to the property-based lookups.
            if (TryGetEmployeeEmailAddress(uniqueId, out string email))
            {
                return email;
            }

            if (TryGetTeamEmailAddress(uniqueId, out email))
            {
                return email;
            }

            if (TryGetCachedEmailAddress(uniqueId, out email))
            {
                return email;
            }

            if (TryOpenItemAndGetEmailAddress(uniqueId, out email))
            {
                return email;
            }

            return null;
        }

        private bool TryGetCachedEmailAddress(ItemUniqueId uniqueId, out string email)
        {
            // Only business object types whose items are held in the cache are looked up here.
            if (!portal.Cache.IsCached(uniqueId.Boid))
            {
                email = null;
                return false;
            }

            // CachedProperties is a semicolon-separated list. When it is null, the list is empty
            // and the method returns false.
            var cachedPropertyNames = portal.ConfigurationInfo.BusinessObjectInfos[uniqueId.Boid].CachedProperties?.Split(';') ?? Array.Empty<string>();

            var availablePropertyNames = cachedPropertyNames.Where(propertyName =>
                EmailPropertyNameEndings.Any(ending => propertyName.EndsWith(ending, StringComparison.InvariantCultureIgnoreCase))).ToList();

            foreach (string availablePropertyName in availablePropertyNames)
            {
                // The property name wrapped in "[{...}]" forms the cache expression. The first
                // non-empty value, in configured order, wins.
                email = portal.Cache.GetItemText(uniqueId.Id, "[{" + availablePropertyName + "}]");
                if (!string.IsNullOrEmpty(email))
                {
                    return true;
                }
            }
            email = null;
            return false;
        }

        private bool TryOpenItemAndGetEmailAddress(ItemUniqueId uniqueId, out string email)
        {
            // Applies the same suffix filter, but over every property of the type rather than only
            // the cached ones.
            var availablePropertyNames = portal.ConfigurationInfo.BusinessObjectInfos[uniqueId.Boid].GetPropertyNames()
                .Where(propertyName =>
                    EmailPropertyNameEndings.Any(ending => propertyName.EndsWith(ending, StringComparison.InvariantCultureIgnoreCase))).ToList();

            // Skips opening the item when the type has no matching property.
            if (!availablePropertyNames.Any())
            {
                email = null;
                return false;
            }

            // The finally closes the item on every exit, including an early return from inside the
            // loop or an exception.
            var businessItem = portal.OpenItem(uniqueId.Id, uniqueId.Boid, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                foreach (string availablePropertyName in availablePropertyNames)
                {
                    email = businessItem.Properties[availablePropertyName].ValueAsString;
                    if (!string.IsNullOrEmpty(email))
                    {
                        return true;
                    }
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(businessItem);
            }

            email = null;
            return false;
        }

        private bool TryGetEmployeeEmailAddress(ItemUniqueId uniqueId, out string email)
        {
            if (uniqueId.Boid != Employee.Id && uniqueId.Boid != ExternalEmployee.Id)
            {
                email = null;
                return false;
            }

            // Reads the employee's default account id from the cache so the account selection can
            // prefer it.
            long defaultEmailAccountId = portal.Cache.GetItemID(uniqueId.Id, "[{Personnel_Default_EmailAccount_ID}]");

            return TryGetEmailAddressFromEmailAccount(uniqueId, defaultEmailAccountId, out email);
        }

        private bool TryGetTeamEmailAddress(ItemUniqueId uniqueId, out string email)
        {
            if (uniqueId.Boid != Team.Id)
            {
                email = null;
                return false;
            }

            // Teams have no default account. Passing 0 leaves the choice to the active-account
            // rule.
            return TryGetEmailAddressFromEmailAccount(uniqueId, 0, out email);
        }

        private bool TryGetEmailAddressFromEmailAccount(ItemUniqueId uniqueId, long itemDefaultEmailAccountId, out string email)
        {
            // Keeps the cached e-mail accounts whose linked item id equals this item's Id. Only
            // the Id is compared, not the BOID.
            var emailAccountIds = portal.Cache.GetCachedIDs(Constants.Activities.Objects.EmailAccount.Id).Where(emailAccountId =>
                portal.Cache.GetItemID(emailAccountId, "[{EmailAccount_Item_ID}]") == uniqueId.Id).ToList();

            long selectedEmailAccountId = 0;
            // The default account wins at once and ends the loop. Otherwise the last active
            // account in list order is kept. Example: accounts 5 (active), 7 (inactive) and 9
            // (active) with default 0 give 9. With default 7 they give 7, even though 7 is
            // inactive.
            foreach (long emailAccountId in emailAccountIds)
            {
                if (emailAccountId == itemDefaultEmailAccountId)
                {
                    selectedEmailAccountId = emailAccountId;
                    break;
                }
                if (portal.Cache.GetItemBoolean(emailAccountId, "[{EmailAccount_Active}]"))
                {
                    selectedEmailAccountId = emailAccountId;
                }
            }

            // Returns true once an account is selected, even if its e-mail text is empty, so later
            // sources are not tried.
            if (selectedEmailAccountId != 0)
            {
                email = portal.Cache.GetItemText(selectedEmailAccountId, "[{EmailAccount_Email}]");
                return true;
            }

            email = null;
            return false;
        }
    }
}
