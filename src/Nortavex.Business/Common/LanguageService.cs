/*
 * Resolves a culture or a language number for an item, and both public methods take the same path.
 * An empty ID throws, an ID of 0 gives the portal value, and employee types ask the portal for the
 * user's setting. Other types look up dimension IDs with one SQL query. GetItemCulture uses both
 * the language and country dimensions, while GetItemLanguageNumber uses only the language
 * dimension.
 */
using System;
using System.Globalization;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Accounts.Objects;
using static Nortavex.Business.Constants.Organization.Objects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// Finds an item's culture or language number. Employees use their user settings, and accounts
    /// and contacts use their language and country dimensions; in every other case the portal
    /// default applies.
    /// </summary>
    public class LanguageService : ILanguageService
    {
        /// <summary>
        /// The portal is the only state, and every lookup goes through it: user settings, SQL, and
        /// conversions.
        /// </summary>
        private readonly Portal portal;

        public LanguageService(Portal portal)
        {
            this.portal = portal;
        }

        public CultureInfo GetItemCulture(ItemUniqueId uniqueId)
        {
            if (uniqueId.IsEmpty)
            {
                throw new ArgumentException($"{nameof(uniqueId)} cannot be empty");
            }

            // An ID of 0 with a type names no item, so the portal culture is used without a
            // lookup.
            if (uniqueId.Id == 0)
            {
                return portal.GetPortalCulture();
            }

            if (uniqueId.Boid == Employee.Id || uniqueId.Boid == ExternalEmployee.Id)
            {
                // The portal's result is returned as it is, with no fallback to the portal culture
                // as on the dimension path.
                return portal.TryGetUserCulture(uniqueId.Id);
            }

            (long languageDimensionId, long countryDimensionId) = GetLanguageAndCountryDimensions(uniqueId);

            // With no language there is no culture, even when a country is set.
            if (languageDimensionId != 0)
            {
                return portal.ConvertLanguageIdAndCountryIdToCulture(languageDimensionId, countryDimensionId);
            }

            return portal.GetPortalCulture();
        }

        /// <summary>
        /// The type is resolved from the ID first, so the overload below receives a complete unique
        /// ID.
        /// </summary>
        public int GetItemLanguageNumber(long id)
        {
            return GetItemLanguageNumber(new ItemUniqueId(id, portal.GetItemBOID(id)));
        }

        public int GetItemLanguageNumber(ItemUniqueId uniqueId)
        {
            if (uniqueId.IsEmpty)
            {
                throw new ArgumentException($"{nameof(uniqueId)} cannot be empty");
            }

            if (uniqueId.Id == 0)
            {
                return portal.TryGetPortalLanguageNumber();
            }

            if (uniqueId.Boid == Employee.Id || uniqueId.Boid == ExternalEmployee.Id)
            {
                return portal.TryGetUserLanguageNumber(uniqueId.Id);
            }

            // Only the language matters for a number; the query also reads the country, but it is
            // discarded here.
            long dimensionId = GetLanguageAndCountryDimensions(uniqueId).languageDimensionId;

            if (dimensionId != 0)
            {
                return portal.ConvertLanguageIdToLanguageNumber(dimensionId);
            }

            return portal.TryGetPortalLanguageNumber();
        }

        /// <summary>
        /// A contact falls back field by field to its account's values through COALESCE. Unknown
        /// types, and items with no row, give (0, 0). More than one row makes SingleOrDefault
        /// throw.
        /// </summary>
        private (long languageDimensionId, long countryDimensionId) GetLanguageAndCountryDimensions(ItemUniqueId uniqueId)
        {
            string sql;
            // Each branch aliases its columns to Language_Dimension_ID and Country_Dimension_ID,
            // so one row mapper below serves all three types.
            if (uniqueId.Boid == Account.Id)
            {
                sql = $@"SELECT Account_Language_Dimension_ID AS Language_Dimension_ID, Account_Country_Dimension_ID AS Country_Dimension_ID
FROM terpAccounts
WHERE Account_ID = {uniqueId.Id}";
            }
            else if (uniqueId.Boid == Contact.Id)
            {
                // For example, a contact with no language of its own and country 7, on an account
                // with language 3, yields (3, 7).
                sql = $@"SELECT COALESCE(AccountContact_Language_Dimension_ID, Account_Language_Dimension_ID) AS Language_Dimension_ID
, COALESCE(AccountContact_Country_Dimension_ID, Account_Country_Dimension_ID) AS Country_Dimension_ID
FROM terpAccountsContacts
JOIN terpAccounts ON Account_ID = AccountContact_Account_ID
WHERE AccountContact_ID = {uniqueId.Id}";
            }
            else if (uniqueId.Boid == PrivateContact.Id)
            {
                sql = $@"SELECT PersonnelContact_Language_Dimension_ID AS Language_Dimension_ID, PersonnelContact_Country_Dimension_ID AS Country_Dimension_ID
FROM terpPersonnelsContacts
WHERE PersonnelContact_ID = {uniqueId.Id}";
            }
            else
            {
                // No query runs for these types, so both public methods fall through to the portal
                // default.
                return (languageDimensionId: 0, countryDimensionId: 0);
            }

            return portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r => (
                    languageDimensionId: r.AsInt64("Language_Dimension_ID"),
                    countryDimensionId: r.AsInt64("Country_Dimension_ID")
                    )).SingleOrDefault();
        }
    }
}
