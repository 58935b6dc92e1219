/*
 * Imports contact records. The constructor fixes the target business object, reads two
 * configuration flags and, when no key-field resolver is given, falls back to the contact
 * interface key. GetBusinessItem decides which existing contact a record updates. It first tries a
 * key-field match and then, if enabled, a name-and-account duplicate search. In interactive
 * sessions without a key match, that search lets the user pick a contact. ImportItem wraps the
 * base import so identifiers are written to the same DB script afterwards. BeforeSetProperty takes
 * over setting the account link so it can refuse to move an existing contact to another account.
 */
using System.Collections;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using Nortavex;
using Nortavex.Business.CRM.Accounts;
using Nortavex.Connectivity.DataImport;
using Business = Nortavex.Business;

namespace Nortavex.Connectivity.DataImport
{
    public class ContactsGateway : Gateway, IGateway
    {
        /// <summary>
        /// Helper bound to the contact business object; ImportItem uses it to add identifier rows
        /// to the DB script.
        /// </summary>
        protected IdentifierAssignmentHelper IdentifierAssignmentHelper { get; }
        /// <summary>
        /// Read from the gateway configuration, defaulting to false, and passed on to identifier
        /// assignment.
        /// </summary>
        private bool OverwriteIdentifiers { get; }
        protected bool DuplicatesCheck { get; }

        public ContactsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver,
            KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Business.Constants.Accounts.Objects.Contact.Guid;
            IdentifierAssignmentHelper = new IdentifierAssignmentHelper(m_BOGUID);

            OverwriteIdentifiers = GetBooleanValueOrDefault(config, "OverwriteIdentifiers", false);
            // Duplicate matching is on unless the configuration turns it off.
            DuplicatesCheck = GetBooleanValueOrDefault(config, "DuplicatesCheck", true);

            if (itemResolver == null)
            {
                // Without a supplied resolver, existing contacts are located through the interface
                // key field.
                m_ItemResolver = new KeyFieldTableResolver(p, "AccountContact_InterfaceKey1");
            }
        }

        protected override void AddSpecificConfigurationSettings(System.Xml.Linq.XElement gatewayElement)
        {
            // Writes both flags back so a saved configuration reproduces the current settings.
            gatewayElement.Add(new System.Xml.Linq.XElement("OverwriteIdentifiers", OverwriteIdentifiers));
            gatewayElement.Add(new System.Xml.Linq.XElement("DuplicatesCheck", DuplicatesCheck));
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // The identifiers value is read from the row before the base import and applied to the
            // DB script only after it.
            var identifiers = TryGetValue(values, "AccountContactIdentifiers");
            // Only new contacts (ID 0) are flagged for activation; updates keep their current
            // state.
            if (this.ActivationAfterImport && bItem.ID == 0)
            {
                bItem.Properties["AccountContact_ImportRequiresActivation"].Value = true;
            }

            base.ImportItem(bItem, values, dbs);

            AssignIdentifiersToDBScript(bItem, identifiers, OverwriteIdentifiers, IdentifierAssignmentHelper, dbs);
        }

        protected override bool GetBusinessItem(ref BusinessItem bItem, Hashtable items)
        {
            // Check for an existing contact
            long id = 0;
            // With CreateAlways, no lookup runs, so id stays 0 and the record is always imported
            // as a new contact.
            if (this.ImportOption != ImportOption.CreateAlways)
            {
                var existingItem = FindExistingItemID(items);

                // Use the ID, not the interface key because
                // two records can be imported with the same interface key which
                // would results in the second one overwriting the first one.
                if (existingItem != null)
                {
                    id = existingItem.Id;
                }

                if (DuplicatesCheck)
                {
                    long existingAccountId = 0;
                    // A temporary item, disposed at the end of the block, is used only to turn the
                    // account key from the row into an account ID through the gateway resolver.
                    using (var accountItem = m_Portal.CreateItem(m_BOGUID, false))
                    {
                        var accountIdKeyField = "AccountContact_Account_ID";
                        string accountValue = TryGetValue(items, accountIdKeyField);
                        var accountProp = accountItem.BusinessObject.PropertyInfos[accountIdKeyField];
                        m_GatewayResolver.ResolveID(accountItem, accountProp, accountValue);
                        existingAccountId = System.Convert.ToInt64(accountItem.Properties[accountIdKeyField].Value);
                    }

                    var matchFinder = ContainerFactory.GetItem<IMatchFinder>();
                    var verificationContactModel = new VerificationContactModel()
                    {
                        LastName = TryGetValue(items, "AccountContact_LastName"),
                        FirstName = TryGetValue(items, "AccountContact_FirstName"),
                        AccountId = existingAccountId,
                    };
                    var existingContacts = matchFinder.FindContactMatch(verificationContactModel);

                    if (existingContacts != null)
                    {
                        // Ask the user to select a contact
                        if (m_Portal.Application.Interactive && existingItem is null)
                        {
                            var eventWrapper = new ExistsEventWrapper(m_Portal);
                            var eventArgs = new ContactExistsEventArgs(id, existingContacts, verificationContactModel);
                            eventWrapper.OnContactExists(this, eventArgs);
                            // On cancel, id keeps its value, which is 0 here, so a new contact is
                            // created.
                            if (!eventArgs.Cancel)
                            {
                                id = eventArgs.SelectedId.Id;
                            }
                        }

                        // Log duplicates even if the user failed to select a contact to update
                        if (existingContacts.Any(x => x.Id != id))
                        {
                            var logMessage = $"Imported contact has been identified as a potential duplicate for contact ID" +
                                $" {string.Join(",", existingContacts.Select(x => x.Id).Where(x => x != id))}";
                            m_Portal.Trace.Log(logMessage, this);
                        }
                    }
                }
            }

            return IsBusinessItemNew(ref bItem, items, id);
        }

        protected override void BeforeSetProperty(BusinessItem bItem, PropertyInfo prop, string value, ref bool cancel)
        {
            string name = prop.Name;

            if (name == "AccountContact_Account_ID")
            {
                // cancel stops the base from setting the raw value, because the resolver below
                // writes the resolved account ID itself.
                cancel = true;

                long iOldValue = System.Convert.ToInt64(bItem.Properties[prop.Name].Value);
                m_GatewayResolver.ResolveID(bItem, prop, value);
                long iNewValue = System.Convert.ToInt64(bItem.Properties[prop.Name].Value);

                if ((ImportOption == ImportOption.OverrideOnlyExistingData) || (ImportOption == ImportOption.OverrideExistingData))
                {
                    // Example: stored account 12 and resolved account 15 throws; a stored 0 (no
                    // account yet) or an unchanged ID passes.
                    if ((iOldValue != 0) && (iOldValue != iNewValue))
                    {
                        throw new System.Exception(m_Portal.Translation.GetFieldCurrentCaption("AccountUpdateNotAllowed").Replace("[{AccountNumber}]", m_Portal.Cache.GetItemTextShort(iNewValue)));
                    }
                }
            }
        }
    }
}
