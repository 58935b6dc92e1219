using System;
using System.Collections;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite;
using Nortavex.Business.CRM.Accounts;
using Nortavex.ObjectModel;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Accounts gateway.
    /// </summary>
    public class AccountsGateway : Gateway, IGateway
    {
        private bool OverwriteNumber
        {
            get;
        }

        /// <summary>
        /// Whether to delete old system identifiers and create new ones (delete and create identifier for each new assignment).
        /// </summary>
        protected bool OverwriteIdentifiers
        {
            get;
        }

        /// <summary>
        /// Whether to check imported accounts for duplicates or not.
        /// </summary>
        protected bool DuplicatesCheck
        {
            get;
        }

        /// <summary>
        /// System identifier assignment helper. 
        /// </summary>
        protected IdentifierAssignmentHelper IdentifierAssignmentHelper
        {
            get;
        }

        /// <summary>
        /// Initializes a new instance of the
        /// Nortavex.Connectivity.DataImport.AccountsGateway
        /// class.
        /// </summary>
        /// <param name="p">
        /// A reference to portal object.
        /// </param>
        /// <param name="config">
        /// Configuration object for this gateway.
        /// </param>
        /// <param name="resolver">
        /// A default reference resolver.
        /// </param>
        /// <param name="itemResolver">
        /// An item resolver (may be null if resolving is not required).
        /// </param>
        public AccountsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Accounts.Objects.Account.Guid;
            IdentifierAssignmentHelper = new IdentifierAssignmentHelper(m_BOGUID);

            // Number overwrite and identifier overwrite default off; the duplicate check defaults
            // on.
            OverwriteNumber = GetBooleanValueOrDefault(config, "OverwriteNumber", false);
            OverwriteIdentifiers = GetBooleanValueOrDefault(config, "OverwriteIdentifiers", false);
            DuplicatesCheck = GetBooleanValueOrDefault(config, "DuplicatesCheck", true);

            // Without a configured resolver, accounts are matched by number alone.
            if (itemResolver == null)
            {
                m_ItemResolver = new KeyFieldTableResolver(p, "Account_Number");
            }
        }

        /// <summary>
        /// Adds some default specific configurations.
        /// </summary>
        /// <param name="gatewayElement">
        /// The root 'Gateway' node of configuration.
        /// </param>
        protected override void AddSpecificConfigurationSettings(System.Xml.Linq.XElement gatewayElement)
        {
            gatewayElement.Add(new System.Xml.Linq.XElement("OverwriteNumber", OverwriteNumber));
            gatewayElement.Add(new System.Xml.Linq.XElement("OverwriteIdentifiers", OverwriteIdentifiers));
            gatewayElement.Add(new System.Xml.Linq.XElement("DuplicatesCheck", DuplicatesCheck));
        }

        /// <summary>
        /// Imports one item.
        /// </summary>
        /// <param name="bItem">
        /// Business item.
        /// </param>
        /// <param name="values">
        /// Hash with item values from data.
        /// </param>
        /// <param name="dbs">
        /// Second stage DBScript object.
        /// </param>
        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // Only new accounts are flagged for activation.
            if (this.ActivationAfterImport && bItem.ID == 0)
            {
                bItem.Properties["Account_ImportRequiresActivation"].Value = true;
            }

            // The number and identifiers are read before the base import because SetProperty skips
            // them; they are written separately afterwards.
            var number = TryGetValue(values, "Account_Number");
            
            var identifiers = TryGetValue(values, "AccountIdentifiers");
            base.ImportItem(bItem, values, dbs);

            AssignIdentifiersToDBScript(bItem, identifiers, OverwriteIdentifiers, IdentifierAssignmentHelper, dbs);

            // The number is written by SQL after the item, and only when overwriting is enabled.
            if (OverwriteNumber)
            {
                UpdateAccountNumberToDBScript(bItem, number, dbs);
            }
        }

        /// <summary>
        /// Gets or creates a business item object.
        /// </summary>
        /// <param name="bItem">
        /// Business item.
        /// </param>
        /// <param name="items">
        /// Hash with item values from data.
        /// </param>
        /// <returns>
        /// True if item is new one.
        /// </returns>
        protected override bool GetBusinessItem(ref BusinessItem bItem, Hashtable items)
        {
            long id = 0;

            if (this.ImportOption != ImportOption.CreateAlways)
            {
                var existingId = FindExistingItemID(items);
                if (existingId != null)
                {
                    id = existingId.Id;
                }

                // The duplicate check runs in every mode except create-only, even when an exact
                // match was found.
                if (DuplicatesCheck)
                {
                    var matchFinder = ContainerFactory.GetItem<IMatchFinder>();
                    var account = new VerificationAccountModel
                    {
                        Lastname = TryGetValue(items, "Account_LastName"),
                        AddressLine = TryGetValue(items, "Account_AddressLine1"),
                        PostalCode = TryGetValue(items, "Account_PostalCode"),
                        Street = TryGetValue(items, "Account_Street"),
                        HouseNumber = TryGetValue(items, "Account_HouseNumber"),
                        City = TryGetValue(items, "Account_City"),
                        Phone = TryGetValue(items, "Account_Phone1")
                    };

                    var matchedAccounts = matchFinder.FindAccountMatch(account);
                    if (matchedAccounts != null)
                    {
                        // Cannot show interactive message in background service because CommonInteractiveMessage sometimes blocks process in background
                        if (m_Portal.Application.Interactive && existingId == null)
                        {
                            var wrapper = new ExistsEventWrapper(m_Portal);
                            var e = new AccountExistsEventArgs(id, matchedAccounts, account);

                            wrapper.OnAccountExists(this, e);
                            if (!e.Cancel)
                            {
                                id = e.SelectedId.Id;
                            }
                        }

                        // Matches other than the chosen ID are only logged; the import proceeds.
                        bool dublicateExists = matchedAccounts.Where(x => x.Id != id).Any();
                        if (dublicateExists)
                        {
                            var message = $"Imported account has been identified as a potential duplicate for account ID";
                            m_Portal.Trace.Log($"{message} {string.Join(",", matchedAccounts.Select(x => x.Id).Where(x => x != id))}", this);
                        }
                    }
                }
            }

            bItem = null;
            return IsBusinessItemNew(ref bItem, items, id);
        }

        private void UpdateAccountNumberToDBScript(BusinessItem bItem, String number, DBScript dbs)
        {
            // An empty number leaves the existing number unchanged.
            if (string.IsNullOrEmpty(number))
            {
                return;
            }

            var sql = new StringBuilder();
            sql.Append("UPDATE terpAccounts SET Account_Number = ");
            sql.Append(BW2GlobalModule.CDBStr(number));
            sql.Append(" WHERE Account_ID = ");

            // For an account not yet saved, its ID is resolved by GUID when the script runs.
            if (bItem.ID == 0)
            {
                sql.Append(ResolveID.GetResolverString(dbs, bItem.GUID));
            }
            else
            {
                sql.Append(bItem.ID);
            }

            dbs.AddSQL(sql.ToString());
        }

        /// <summary>
        /// Sets values of a business item properties.
        /// </summary>
        /// <param name="bItem">
        /// Business item.
        /// </param>
        /// <param name="prop">
        /// Tag.
        /// </param>
        /// <param name="value">
        /// Value from data.
        /// </param>
        protected override void SetProperty(BusinessItem bItem, PropertyInfo prop, string value)
        {
            // Number and identifiers are assigned separately
            var propertyName = prop.Name;
            // Skipped here because ImportItem assigns them after the item is saved.
            if (propertyName == "Account_Number" ||
                propertyName == "AccountIdentifiers")
            {
                return;
            }

            base.SetProperty(bItem, prop, value);
        }
    }
}
