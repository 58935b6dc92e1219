using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.ObjectModel;
using static Nortavex.Business.Constants.Accounts.Objects;
using static Nortavex.Business.Constants.Organization.Objects;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// Letter and e-mail salutations of accounts, contacts, private contacts and employees. An
    /// item's own salutation fields (LetterSalutation1 letter, LetterSalutation2 e-mail) win; with
    /// getPersonnel the current user's own salutation for the item (terpPersonnelsSalutations)
    /// wins over them. Where no field is filled the salutation is built from the chosen standard
    /// salutation, the title and the last name. The fallback is an empty text.
    /// </summary>
    public class SalutationService : ISalutationService
    {
        private readonly Portal portal;
        private readonly ILanguageService languageService;

        public SalutationService(Portal portal, ILanguageService languageService)
        {
            this.portal = portal;
            this.languageService = languageService;
        }

        public string TryGetSalutation(long id, SalutationType type, bool getPersonnel, int languageNumber)
        {
            return id == 0 ? string.Empty : TryGetSalutation(new ItemUniqueId(id, portal.GetItemBOID(id)), type, getPersonnel, languageNumber);
        }

        public string TryGetSalutation(ItemUniqueId uniqueId, SalutationType type, bool getPersonnel, int languageNumber)
        {
            SalutationSourceData source = LoadSource(uniqueId);
            if (source == null)
            {
                return string.Empty;
            }

            if (getPersonnel && source.HasPersonnelSalutation(type))
            {
                return source.GetPersonnelSalutation(type);
            }

            return TryBuildSalutation(uniqueId, source, type, languageNumber);
        }

        /// <summary>
        /// The source's own letter or e-mail salutation when it has one; otherwise the standard
        /// salutation's text in the item's language followed by title and last name, e.g.
        /// "Sehr geehrter Herr Dr. Muster". No standard salutation chosen gives no salutation.
        /// </summary>
        public string TryBuildSalutation(ItemUniqueId uniqueId, SalutationSourceData source, SalutationType type, int languageNumber)
        {
            if (source == null)
            {
                return string.Empty;
            }

            if (source.HasSalutation(type))
            {
                return source.GetSalutation(type);
            }

            if (string.IsNullOrWhiteSpace(source.Salutation))
            {
                return string.Empty;
            }

            string greeting = GetStandardSalutationText(uniqueId, source.Salutation.Trim(), languageNumber);
            return string.Join(" ", new[] { greeting, source.Title, source.LastName }
                .Where(x => !string.IsNullOrWhiteSpace(x))
                .Select(x => x.Trim()));
        }

        /// <summary>
        /// The long text of the standard salutation whose short text (the one the salutation lists
        /// offer and the item stores) is the given one, in the given language or, with 0, in the
        /// item's; the given text itself when no standard salutation has it.
        /// </summary>
        protected virtual string GetStandardSalutationText(ItemUniqueId uniqueId, string salutation, int languageNumber)
        {
            long[] ids = portal.Cache.GetCachedIDs(Constants.Common.Objects.StandardSalutation.Guid) ?? new long[0];
            long standardSalutationId = ids.FirstOrDefault(id =>
                string.Equals(portal.Cache.GetItemTextShort(id)?.Trim(), salutation, StringComparison.OrdinalIgnoreCase));
            if (standardSalutationId == 0)
            {
                return salutation;
            }

            if (languageNumber == 0 && !uniqueId.IsEmpty)
            {
                languageNumber = languageService.GetItemLanguageNumber(uniqueId);
            }

            string text = portal.Cache.GetItemText(languageNumber, standardSalutationId, "Long");
            return string.IsNullOrWhiteSpace(text) ? salutation : text;
        }

        /// <summary>
        /// The item's name and salutation fields, and the current user's own salutations of it;
        /// null for an item of another kind or one that is not found.
        /// </summary>
        private SalutationSourceData LoadSource(ItemUniqueId uniqueId)
        {
            string table;
            string prefix;
            if (uniqueId.Boid == Account.Id)
            {
                (table, prefix) = ("terpAccounts", "Account_");
            }
            else if (uniqueId.Boid == Contact.Id)
            {
                (table, prefix) = ("terpAccountsContacts", "AccountContact_");
            }
            else if (uniqueId.Boid == PrivateContact.Id)
            {
                (table, prefix) = ("terpPersonnelsContacts", "PersonnelContact_");
            }
            else if (uniqueId.Boid == Employee.Id || uniqueId.Boid == ExternalEmployee.Id)
            {
                (table, prefix) = ("terpPersonnels", "Personnel_");
            }
            else
            {
                return null;
            }

            Table item;
            Table personnel;
            using (var dbs = portal.CreateDBScript())
            {
                dbs.AddSelect("Item",
                    $"SELECT {prefix}Salutation, {prefix}Title, {prefix}FirstName, {prefix}MiddleName, {prefix}LastName, " +
                    $"{prefix}LetterSalutation1, {prefix}LetterSalutation2 FROM {table} WHERE {prefix}ID = @1",
                    uniqueId.Id);
                dbs.AddSelect("Personnel",
                    "SELECT PersonnelSalutation_LetterSalutation1, PersonnelSalutation_LetterSalutation2 FROM terpPersonnelsSalutations" +
                    " WHERE PersonnelSalutation_Personnel_ID = @1 AND PersonnelSalutation_Item_ID = @2",
                    portal.User.ID, uniqueId.Id);
                var result = dbs.Execute();
                item = result.GetTable("Item");
                personnel = result.GetTable("Personnel");
            }

            if (item == null || item.RowCount == 0)
            {
                return null;
            }

            var source = new SalutationSourceData
            {
                Salutation = item.GetValueAsString(0, prefix + "Salutation"),
                Title = item.GetValueAsString(0, prefix + "Title"),
                FirstName = item.GetValueAsString(0, prefix + "FirstName"),
                MiddleName = item.GetValueAsString(0, prefix + "MiddleName"),
                LastName = item.GetValueAsString(0, prefix + "LastName"),
                LetterSalutation = item.GetValueAsString(0, prefix + "LetterSalutation1"),
                EmailSalutation = item.GetValueAsString(0, prefix + "LetterSalutation2")
            };

            if (personnel != null && personnel.RowCount > 0)
            {
                source.PersonnelLetterSalutation = personnel.GetValueAsString(0, "PersonnelSalutation_LetterSalutation1");
                source.PersonnelEmailSalutation = personnel.GetValueAsString(0, "PersonnelSalutation_LetterSalutation2");
            }

            return source;
        }
    }
}
