/*
 * Finds existing accounts or contacts that resemble entered data and lets the user pick one of
 * them in a selection dialog. MatchFinder queries the database and returns the best group of
 * candidate ids, or null when nothing matches. VerificationWizard calls it through IMatchFinder
 * and, when candidates exist, fills an ItemSelection-derived dialog, hands it the ids and shows it
 * through the application's Invoke. ExistsEventWrapper builds the same dialogs from event args
 * that already carry candidate ids, and writes the user's choice back into those args. Display
 * properties and candidate ids are set before the dialog is shown, since ItemSelection reads the
 * ids when it lays out its grid.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants.Accounts;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Accounts
{
    /// <summary>
    /// Event handlers that turn an "already exists" event into a user choice: the args supply the
    /// entered data and candidate ids, and the handler writes the picked id, or a cancel flag, back
    /// into the same args object.
    /// </summary>
    public class ExistsEventWrapper
    {
        private readonly Portal portal;

        public ExistsEventWrapper(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Fills the account selection dialog with the entered name and address so the user can
        /// compare them with the candidates in the grid. OK stores the selected id in e.SelectedId
        /// and Cancel sets e.Cancel; any other result leaves both untouched.
        /// </summary>
        public void OnAccountExists(object sender, AccountExistsEventArgs e)
        {
            var selectionDialog = (AccountSelection)portal.CreateItem(Objects.AccountWizard.Guid, false);
            var model = e.AccountModel;
            selectionDialog.Properties["Runtime_ProjectTitle"].Value = model.Title;
            selectionDialog.Properties["Runtime_Account_LastName"].Value = model.Lastname;
            selectionDialog.Properties["Account_AddressLine1"].Value = model.AddressLine;
            selectionDialog.Properties["Runtime_Account_PostalCode"].Value = model.PostalCode;
            selectionDialog.Properties["Runtime_Account_Street"].Value = model.Street;
            selectionDialog.Properties["Runtime_Account_HouseNumber"].Value = model.HouseNumber;
            selectionDialog.Properties["Runtime_Account_City"].Value = model.City;
            selectionDialog.SetCandidateIds(e.ExistingIds);

            // The dialog is shown inside Application.Invoke and the args are changed from within
            // the delegate, so the sender sees the outcome through e rather than through a return
            // value.
            this.portal.Application.Invoke(new EventHandler((sndr, evnt) =>
            {
                var result = selectionDialog.ShowDialog();
                if (result == BusinessItem.BW2DialogResult.OK)
                {
                    e.SelectedId = selectionDialog.SelectedItemUniqueId;
                }
                else if (result == BusinessItem.BW2DialogResult.Cancel)
                {
                    e.Cancel = true;
                }
            }));
        }

        /// <summary>
        /// Contact counterpart of OnAccountExists, but only an OK result is written back, so
        /// cancelling leaves e.SelectedId and e.Cancel as they were.
        /// </summary>
        public void OnContactExists(object sender, ContactExistsEventArgs e)
        {
            var selectionDialog = (ContactSelection)portal.CreateItem(Objects.ContactWizard.Guid, false);
            var model = e.ContactModel;
            selectionDialog.Properties["Runtime_ProjectTitle"].Value = model.Title;
            selectionDialog.Properties["Runtime_AccountContact_Account_ID"].Value = model.AccountId;
            selectionDialog.Properties["Runtime_AccountContact_LastName"].Value = model.LastName;
            selectionDialog.Properties["Runtime_AccountContact_FirstName"].Value = model.FirstName;
            selectionDialog.SetCandidateIds(e.ExistingIds);

            this.portal.Application.Invoke(new EventHandler((sndr, evnt) =>
            {
                if (selectionDialog.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                {
                    e.SelectedId = selectionDialog.SelectedItemUniqueId;
                }
            }));
        }
    }

    /// <summary>
    /// Base for the selection dialogs: derived classes name the grid control and the SQL column its
    /// rows are keyed by, and this class restricts the grid to the candidate ids and records the
    /// row the user confirms.
    /// </summary>
    public abstract class ItemSelection : BusinessItem
    {
        /// <summary>
        /// Set only when the user confirms a row; it keeps its default otherwise.
        /// </summary>
        public ItemUniqueId SelectedItemUniqueId { get; private set; }

        /// <summary>
        /// Stored as given and enumerated again in OnLayout, so it must be set before the dialog is
        /// laid out.
        /// </summary>
        private IEnumerable<ItemUniqueId> candidateIds;

        protected abstract string GridName { get; }
        protected abstract string SqlFieldName { get; }

        public void SetCandidateIds(IEnumerable<ItemUniqueId> ids)
        {
            this.candidateIds = ids;
        }

        /// <summary>
        /// Adds the runtime title property that callers fill after creating the dialog.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();
            this.Properties.Add(
                "Runtime_ProjectTitle",
                BusinessProperty.BusinessPropertyDataTypeEnum.tString);
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // With null or no ids the grid keeps its own query. For example, ids 5 and 7 give
            // "<field> IN ('5', '7')", each id rendered by CDBStr.
            if (this.candidateIds != null && this.candidateIds.Count() > 0)
            {
                var grid = (TreeGrid)this.Host[this.GridName];
                var ids = string.Join(", ", this.candidateIds.Select(id => BW2GlobalModule.CDBStr(id.Id)));
                grid.SQLRestriction = this.SqlFieldName + " IN (" + ids + ")";
            }
        }

        /// <summary>
        /// The OK button click and a double-click on a grid row both confirm the current grid row:
        /// its item id and BO id become SelectedItemUniqueId and the dialog result becomes OK.
        /// Other controls and events get only the base handling.
        /// </summary>
        protected override void OnControlEvent(Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender.Name == "btnOk" && e.Name == "Click"
                || sender.Name == this.GridName && e is TreeGrid.DoubleClickRow)
            {
                e.Handled = true;
                var grid = (TreeGrid)this.Host[this.GridName];
                this.SelectedItemUniqueId = new ItemUniqueId(grid.SelectedItemID, grid.SelectedItemBOID);
                this.DialogResult = BW2DialogResult.OK;
            }
        }
    }

    /// <summary>
    /// Looks up likely duplicates with one SQL query per call, limited to ten rows, and sorts the
    /// rows into priority groups. Only the highest non-empty group is returned, and null means
    /// there is no candidate at all.
    /// </summary>
    public class MatchFinder : IMatchFinder
    {
        private readonly Portal portal;

        public MatchFinder(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// An account is a candidate when it is active, has the same postal code, and the entered
        /// street starts with the first five characters of its stored street; a stored
        /// "Hauptstrasse" matches the input "Hauptstr. 12" because both begin with "Haupt". The
        /// query also flags a last-name match by the same five-character rule and an exact phone
        /// match, and orders by those flags before TOP 10 applies.
        /// </summary>
        public IEnumerable<ItemUniqueId> FindAccountMatch(VerificationAccountModel model)
        {
            var sqlAccounts =
                "SELECT TOP 10 CASE WHEN " + model.Lastname.CDBStr() + @"
LIKE LEFT(Account_LastName, 5) + '%' AND Account_LastName <> '' THEN 1 ELSE 0 END AS LastNameMatch,
CASE WHEN Account_Phone1=" + model.Phone.CDBStr() + @" THEN 1 ELSE 0 END AS PhoneMatch,
terpAccounts.Account_ID, terpAccounts.Account_BOID 
FROM terpAccounts 
WHERE Account_Active=1 
AND " + model.Street.CDBStr()
    +                                 @" LIKE LEFT(Account_Street, 5) + '%' AND Account_Street <> '' 
AND Account_PostalCode=" + model.PostalCode.CDBStr() + @"
ORDER BY LastNameMatch DESC, PhoneMatch DESC";
            var tableAccounts = portal.GetTableNoCacheUpdate(sqlAccounts);
            var matchingLastNameAdresPhone = new List<ItemUniqueId>();
            var matchingLastName = new List<ItemUniqueId>();
            var matchingAdress = new List<ItemUniqueId>();

            if (tableAccounts.RowCount > 0)
            {
                for (var i = 0; i < tableAccounts.RowCount; i++)
                {
                    var accountId = Convert.ToInt64(tableAccounts.GetValue(i, tableAccounts.Columns.get_Column("Account_ID").Index));
                    var boId = Convert.ToInt64(tableAccounts.GetValue(i, tableAccounts.Columns.get_Column("Account_BOID").Index));

                    // Rows whose id is 0 are skipped and land in no group.
                    if (accountId != 0)
                    {
                        // Column 1 is PhoneMatch and column 0 is LastNameMatch, by their order in
                        // the SELECT list. A row with a phone match goes to the first group
                        // whatever its last-name flag, a row with only a last-name match goes to
                        // the second, and the rest, matched by street and postal code alone, go to
                        // the third.
                        if (Convert.ToInt32(tableAccounts.GetValue(i, 1)) == 1)
                        {
                            matchingLastNameAdresPhone.Add(new ItemUniqueId(accountId, boId));
                        }
                        else if (Convert.ToInt32(tableAccounts.GetValue(i, 0)) == 1)
                        {
                            matchingLastName.Add(new ItemUniqueId(accountId, boId));
                        }
                        else
                        {
                            matchingAdress.Add(new ItemUniqueId(accountId, boId));
                        }
                    }
                }
            }

            // Lower groups are dropped once a higher one has entries; for example, rows flagged
            // phone, none and last name yield only the single phone row.
            if (matchingLastNameAdresPhone.Count > 0)
            {
                return matchingLastNameAdresPhone;
            }

            if (matchingLastName.Count > 0)
            {
                return matchingLastName;
            }

            if (matchingAdress.Count > 0)
            {
                return matchingAdress;
            }

            // Returns null rather than an empty list, because VerificationWizard tests for null to
            // decide whether to show a dialog.
            return null;
        }

        /// <summary>
        /// Contact candidates are limited to an active account with the given account id. The
        /// last-name and first-name flags use the same five-character prefix rule as the account
        /// search, and rows are ordered by those flags before TOP 10 applies.
        /// </summary>
        public IEnumerable<ItemUniqueId> FindContactMatch(VerificationContactModel model)
        {
            var sqlAccounts =
                @"SELECT TOP 10 CASE WHEN {0}
LIKE LEFT(AccountContact_LastName, 5) + '%' AND AccountContact_LastName <> '' THEN 1 ELSE 0 END AS LastNameMatch,
CASE WHEN {1}
LIKE LEFT(AccountContact_FirstName, 5) + '%' AND AccountContact_FirstName <> '' THEN 1 ELSE 0 END AS FirstNameMatch,
terpAccountsContacts.AccountContact_ID, terpAccountsContacts.AccountContact_BOID 
FROM terpAccountsContacts INNER JOIN terpAccounts ON Account_ID = AccountContact_Account_ID
AND Account_ID = {2}
WHERE Account_Active=1 ORDER BY LastNameMatch DESC, FirstNameMatch DESC";
            var query = string.Format(sqlAccounts, model.LastName.CDBStr(), model.FirstName.CDBStr(), model.AccountId);
            var tableAccounts = portal.GetTableNoCacheUpdate(query);
            var matchingLastNameFirstName = new List<ItemUniqueId>();
            var matchingLastName = new List<ItemUniqueId>();

            if (tableAccounts.RowCount > 0)
            {
                for (var i = 0; i < tableAccounts.RowCount; i++)
                {
                    var accountContactId = Convert.ToInt64(tableAccounts.GetValue(i, tableAccounts.Columns.get_Column("AccountContact_ID").Index));
                    var boId = Convert.ToInt64(tableAccounts.GetValue(i, tableAccounts.Columns.get_Column("AccountContact_BOID").Index));

                    if (accountContactId != 0)
                    {
                        // Column 1 is FirstNameMatch here. Rows with a first-name match go to the
                        // first group, and every other row goes to the second whether or not its
                        // last name matched.
                        if (Convert.ToInt32(tableAccounts.GetValue(i, 1)) == 1)
                        {
                            matchingLastNameFirstName.Add(new ItemUniqueId(accountContactId, boId));
                        }
                        else
                        {
                            matchingLastName.Add(new ItemUniqueId(accountContactId, boId));
                        }
                    }
                }
            }

            if (matchingLastNameFirstName.Count > 0)
            {
                return matchingLastNameFirstName;
            }

            if (matchingLastName.Count > 0)
            {
                return matchingLastName;
            }

            // Reached only when the query returned no rows, or only rows with id 0.
            return null;
        }
    }

    /// <summary>
    /// Runs verification for a single account or contact: it finds candidates, shows the matching
    /// selection dialog and returns the chosen id. It returns ItemUniqueId.Empty when there were no
    /// candidates or the user did not confirm.
    /// </summary>
    public class VerificationWizard
    {
        private readonly Portal portal;
        private readonly IMatchFinder finder;
        public VerificationWizard(Portal portal)
        {
            this.portal = portal;
            // The finder is resolved from ContainerFactory rather than built from the portal
            // argument, so whatever IMatchFinder is registered there decides the candidates.
            this.finder = ContainerFactory.GetItem<IMatchFinder>();
        }

        public ItemUniqueId VerifyAccount(VerificationAccountModel model)
        {
            // Checked before any database query, so a non-interactive call fails at once with
            // InvalidOperationException instead of searching.
            if (!this.portal.Application.Interactive)
            {
                throw new InvalidOperationException(
                    "Verification of accounts requires user interaction and can be used only in interactive mode!");
            }

            var result = ItemUniqueId.Empty;
            var foundAccounts = this.finder.FindAccountMatch(model);
            if (foundAccounts != null)
            {
                var selectionDialog = (AccountSelection)portal.CreateItem(Objects.AccountWizard.Guid, false);
                selectionDialog.Properties["Runtime_ProjectTitle"].Value = model.Title;
                selectionDialog.Properties["Runtime_Account_LastName"].Value = model.Lastname;
                selectionDialog.Properties["Account_AddressLine1"].Value = model.AddressLine;
                selectionDialog.Properties["Runtime_Account_PostalCode"].Value = model.PostalCode;
                selectionDialog.Properties["Runtime_Account_Street"].Value = model.Street;
                selectionDialog.Properties["Runtime_Account_HouseNumber"].Value = model.HouseNumber;
                selectionDialog.Properties["Runtime_Account_City"].Value = model.City;
                selectionDialog.SetCandidateIds(foundAccounts);

                // result is captured by the delegate and returned after Invoke; it keeps
                // ItemUniqueId.Empty unless the dialog closed with OK.
                this.portal.Application.Invoke(new EventHandler((sender, e) =>
                {
                    if (selectionDialog.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                    {
                        result = selectionDialog.SelectedItemUniqueId;
                    }
                }));
            }

            return result;
        }

        /// <summary>
        /// Same flow as VerifyAccount with the contact finder and dialog; the model's account id is
        /// shown in the dialog and also limits the search.
        /// </summary>
        public ItemUniqueId VerifyContact(VerificationContactModel model)
        {
            if (!portal.Application.Interactive)
            {
                throw new InvalidOperationException(
                    "Verification of contacts requires user interaction and can be used only in interactive mode!");
            }

            var result = ItemUniqueId.Empty;
            var foundContacts = this.finder.FindContactMatch(model);
            if (foundContacts != null)
            {
                var selectionDialog = (ContactSelection)portal.CreateItem(Objects.ContactWizard.Guid, false);
                selectionDialog.Properties["Runtime_ProjectTitle"].Value = model.Title;
                selectionDialog.Properties["Runtime_AccountContact_Account_ID"].Value = model.AccountId;
                selectionDialog.Properties["Runtime_AccountContact_LastName"].Value = model.LastName;
                selectionDialog.Properties["Runtime_AccountContact_FirstName"].Value = model.FirstName;
                selectionDialog.SetCandidateIds(foundContacts);

                this.portal.Application.Invoke(new EventHandler((sender, e) =>
                {
                    if (selectionDialog.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                    {
                        result = selectionDialog.SelectedItemUniqueId;
                    }
                }));
            }

            return result;
        }
    }
}
