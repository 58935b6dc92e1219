/*
 * Imports rows that each carry account columns and "AccountContact" columns, grouping consecutive
 * rows with the same account key into one account with a list of contacts. ImportElementItem
 * builds the key for each row and either adds the row's contact to the account being collected or
 * passes that account on for import and starts a new one; m_KeyValue and m_CurrentObject hold this
 * grouping state between calls. ImportGatewayObject writes the account through the inherited
 * account logic and then calls CreateContact for each contact, giving it either the account ID or,
 * for a new account, a ResolveID. Contacts are matched against existing ones by a separate
 * resolver whose key fields come from configuration plus the account ID, and unless the option is
 * CreateAlways, CheckFields must have initialized both resolvers before rows arrive.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Accounts and contacts gateway.
    /// </summary>
    public class AccountsAndContactsGateway : AccountsGateway, IGateway
    {
        /// <summary>
        /// System identifier assignment helper. 
        /// </summary>
        protected IdentifierAssignmentHelper ContactIdentifierAssignmentHelper
        {
            // Assigned once in the constructor for the contact business object and passed to
            // AssignIdentifiersToDBScript for every contact that is written.
            get;
        }

        /// <summary>
        /// Finds existing contacts; its key fields come from the "ContactItemResolver"
        /// configuration, and CheckFields adds AccountContact_Account_ID to them.
        /// </summary>
        private ContactResolver m_ContactItemResolver;
        private string m_ContactGUID = Nortavex.Business.Constants.Accounts.Objects.Contact.Guid;
        /// <summary>
        /// Key of the account currently being collected. It starts empty, so if the first row's
        /// joined key is also empty, that row takes the contact branch of ImportElementItem instead
        /// of starting an account.
        /// </summary>
        private string m_KeyValue = "";

        /// <summary>
        /// Initializes a new instance of the
        /// Nortavex.Connectivity.DataImport.AccountsAndContactsGateway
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
        public AccountsAndContactsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            ContactIdentifierAssignmentHelper = new IdentifierAssignmentHelper(Nortavex.Business.Constants.Accounts.Objects.Contact.Guid);

            // The contact's account link is not taken from the data; CreateContact sets it from
            // the account ID.
            m_IgnoredFields.Add("AccountContact_Account_ID");

            // Parsing ContactItemResolver
            List<string> contactItemResolverFields = new List<string>();
            // Each "Field" child becomes a contact key field in document order. Without the
            // element, number and last name are used, the same pair that
            // AddSpecificConfigurationSettings writes.
            var contactItemResolverXml = config.GatewayElement.Element("ContactItemResolver");
            if (contactItemResolverXml != null)
            {
                foreach (var field in contactItemResolverXml.Elements("Field"))
                {
                    contactItemResolverFields.Add(field.Value);
                }
            }
            else
            {
                // Set default fields contact item resolver
                contactItemResolverFields.Add("AccountContact_Number");
                contactItemResolverFields.Add("AccountContact_LastName");
            }
            m_ContactItemResolver = new ContactResolver(m_Portal, contactItemResolverFields);
        }

        /// <summary>
        /// Adds some default specific configurations.
        /// </summary>
        /// <param name="gatewayElement">
        /// The root 'Gateway' node of configuration.
        /// </param>
        protected override void AddSpecificConfigurationSettings(XElement gatewayElement)
        {
            base.AddSpecificConfigurationSettings(gatewayElement);
            // Writes the same two default contact key fields that the constructor falls back to,
            // so a saved configuration keeps the default matching.
            gatewayElement.Add(new XElement("ContactItemResolver",
                new XElement("Field", "AccountContact_Number"),
                new XElement("Field", "AccountContact_LastName")));
        }

        /// <summary>
        /// Checks info properties that are required (exists and value is not null).
        /// </summary>
        protected override void CheckPropertyRequiredFields(string BOGUID, StringBuilder missedFields)
        {
            base.CheckPropertyRequiredFields(BOGUID, missedFields);
            // Required fields of the contact object are collected into the same builder as those
            // of the account object.
            base.CheckPropertyRequiredFields(m_ContactGUID, missedFields);
        }

        /// <summary>
        /// Checks all fields, related with gateway logic. If item resolver, code and others require specific field, it adds field to the database.
        /// </summary>
        protected override void CheckFields()
        {
            // Each account name or address column that is mapped in the data becomes a key field
            // of the account resolver, so these fields are added before Initialize runs.
            if (m_Fields.ContainsValue("Account_LastName")) m_ItemResolver.AddKeyField("Account_LastName");
            if (m_Fields.ContainsValue("Account_AddressLine1")) m_ItemResolver.AddKeyField("Account_AddressLine1");
            if (m_Fields.ContainsValue("Account_Street")) m_ItemResolver.AddKeyField("Account_Street");
            if (m_Fields.ContainsValue("Account_PostalCode")) m_ItemResolver.AddKeyField("Account_PostalCode");
            if (m_Fields.ContainsValue("Account_City")) m_ItemResolver.AddKeyField("Account_City");
            if (m_Fields.ContainsValue("Account_Country_Dimension_ID")) m_ItemResolver.AddKeyField("Account_Country_Dimension_ID");

            // With CreateAlways, existing items are never looked up, so neither resolver is
            // initialized.
            if (this.ImportOption != ImportOption.CreateAlways)
            {
                m_ItemResolver.Initialize();
            }

            base.CheckFields();

            if (this.ImportOption != ImportOption.CreateAlways)
            {
                // Scopes contact matching to one account: a contact with the same number and name
                // under another account is not a match.
                m_ContactItemResolver.AddKeyField("AccountContact_Account_ID");
                m_ContactItemResolver.Initialize();
            }
        }

        /// <summary>
        /// Checks config for imported fields.
        /// </summary>
        protected override void CheckUpdateFields()
        {
            base.CheckUpdateFields();

            if (this.ImportOption != ImportOption.CreateAlways)
            {
                // Each contact key field must be mapped in the data when existing contacts are
                // looked up; otherwise the import stops with an exception.
                foreach (var field in m_ContactItemResolver.KeyFields)
                {
                    if (!m_Fields.ContainsValue(field))
                    {
                        throw new Exception("Key field [" + field + "] is missing in the data. It is not possible to check, if the imported item already exist");
                    }
                }
            }
        }

        /// <summary>
        /// Imports one element, grouping contacts under the account with the same key.
        /// </summary>
        /// <param name="dbs">
        /// Second stage DBScript object.
        /// </param>
        /// <param name="importedCount">
        /// Number of imported items.
        /// </param>
        protected override void ImportElementItem(DBScript dbs, ref int importedCount)
        {
            // Non-empty key parts are joined with ";". For ["A1","","Smith"] the result is
            // "A1;Smith", but for ["A1","Smith",""] it is "A1;Smith;", because the separator is
            // added based on position before the empty last part is skipped.
            string[] keys = GetItemKeys(m_Items);
            string key = "";
            for (int i = 0; i < keys.Length; i++)
            {
                if (!string.IsNullOrEmpty(keys[i]))
                {
                    if (i < keys.Length - 1)
                    {
                        key = key + keys[i] + ";";
                    }
                    else
                    {
                        key = key + keys[i];
                    }
                }
            }
            // A new key hands the collected account to ImportGatewayObject and starts a new
            // Account from this row, which also takes this row's contact. Rows of one account must
            // therefore be consecutive; if a key appears again later, it starts a second account
            // object.
            if (m_KeyValue != key)
            {
                ImportGatewayObject(dbs, ref importedCount);
                m_CurrentObject = new Account(m_Items, key);
                m_KeyValue = m_CurrentObject.Key;
            }
            else
            {
                if (m_CurrentObject == null)
                {
                    // A matching key without a collected account cannot take a contact.
                    throw new InvalidOperationException("Account for a new contact does not exist");
                }
                m_CurrentObject.Lines.Add(new Contact(m_Items));
            }
        }

        /// <summary>
        /// Imports a grouped item.
        /// </summary>
        /// <param name="dbs">
        /// Second stage DBScript object.
        /// </param>
        protected override void ImportGatewayObject(GatewayObject gwObject, DBScript dbs)
        {
            Account account = gwObject as Account;
            BusinessItem bItem = null;
            try
            {
                // True means a new account. A null item means the account is ignored, and its
                // contacts are ignored with it.
                bool create = GetBusinessItem(ref bItem, account.Properties);
                if (bItem != null)
                {
                    ImportItem(bItem, account.Properties, dbs);

                    // A new account has ID 0 until the script runs, so contacts reference it
                    // through a ResolveID built from its unique id.
                    object accountId = bItem.ID;
                    if (bItem.ID == 0)
                    {
                        accountId = new ResolveID(bItem.UniqueId, true);
                    }
                    foreach (Contact contact in account.Lines)
                    {
                        // Contacts with a missing or empty last name are skipped, for example rows
                        // that carry only account data.
                        if (contact.Properties.ContainsKey("AccountContact_LastName")
                            && ((string)contact.Properties["AccountContact_LastName"] != ""))
                            CreateContact(contact, dbs, accountId);
                    }

                    if (create)
                    {
                        _OnCreateItem(bItem, null);
                    }
                    else
                    {
                        _OnUpdateItem(bItem, null);
                    }
                }
                else
                {
                    _OnIgnoreItem(gwObject, null);
                }

                if (bItem != null)
                {
                    // Closed to the script only after all contacts are added; the finally block
                    // closes the item directly if an exception left it open.
                    bItem.CloseToDBScript(dbs);
                }
            }
            finally
            {
                if (bItem != null && !bItem.IsClosed)
                {
                    bItem.Close();
                }
            }
        }

        private void CreateContact(Contact contact, DBScript dbs, object accountID)
        {
            ItemUniqueId id = null;
            BusinessItem bItem = null;
            try
            {
                // A new account cannot have existing contacts, so no lookup is made; CreateAlways
                // skips the lookup as well.
                if (accountID is ResolveID || this.ImportOption == ImportOption.CreateAlways)
                {
                    bItem = m_Portal.CreateItem(m_ContactGUID, true);
                }
                else
                {
                    // Search item by specific fields
                    List<string> fieldValues = new List<string>();
                    // Values follow the resolver's key field order, with the account ID in place
                    // of the account field. With the default keys this gives, for example,
                    // ["C7","Smith","42"].
                    foreach (var field in m_ContactItemResolver.KeyFields)
                    {
                        if (field != "AccountContact_Account_ID")
                        {
                            fieldValues.Add(GetValue(field, contact.Properties));
                        }
                        else
                        {
                            fieldValues.Add(accountID.ToString());
                        }
                    }

                    id = m_ContactItemResolver.ResolveID(fieldValues.ToArray());
                    if (id == null)
                    {
                        // With no match, a contact is created under every option except
                        // OverrideOnlyExistingData.
                        if (this.ImportOption != ImportOption.OverrideOnlyExistingData)
                        {
                            bItem = m_Portal.CreateItem(m_ContactGUID, true);
                        }
                    }
                    else if (id.Id != 0)
                    {
                        if (this.ImportOption == ImportOption.OverrideExistingData ||
                            this.ImportOption == ImportOption.OverrideOnlyExistingData)
                        {
                            bItem = m_Portal.OpenItem(id.Id, BusinessItem.OpenStyle.OpenForWrite, null);
                            long contactAccountID = Convert.ToInt64(bItem.Properties["AccountContact_Account_ID"].Value);
                            // An account ID of 0 means the contact is unassigned and may be taken
                            // over; an existing link to a different account stops the import.
                            if (contactAccountID != 0 && contactAccountID != Convert.ToInt64(accountID))
                            {
                                throw new Exception($"Contact '{contact.Properties["AccountContact_LastName"]}' already exists and assigned to other account");
                            }
                        }

                        // Otherwise bItem is null and contact will be ignored
                    }
                }

                if (bItem != null)
                {
                    bItem.Properties["AccountContact_Account_ID"].ManagedValue = accountID;
                    bItem.Properties["AccountContact_ImportRequiresActivation"].ManagedValue = true;
                    ImportItemValues(bItem, contact.Properties);

                    // Registering the written contact lets later lookups in this run find it.
                    if (this.ImportOption != ImportOption.CreateAlways)
                    {
                        List<string> fieldValues = new List<string>();
                        foreach (var field in m_ContactItemResolver.KeyFields)
                        {
                            if (field != "AccountContact_Account_ID")
                            {
                                fieldValues.Add(GetValue(field, contact.Properties));
                            }
                            else if (accountID is ResolveID)
                            {
                                // The real ID of a new account is unknown yet, so "0" is used for
                                // the account key part.
                                fieldValues.Add("0");
                            }
                            else
                            {
                                fieldValues.Add(accountID.ToString());
                            }
                        }
                        m_ContactItemResolver.RegisterItem(0, fieldValues.ToArray());
                    }

                    bItem.SaveToDBScript(dbs, false);

                    var identifiers = TryGetValue(contact.Properties, "AccountContactIdentifiers");
                    AssignIdentifiersToDBScript(bItem, identifiers, OverwriteIdentifiers, ContactIdentifierAssignmentHelper, dbs);

                    bItem.CloseToDBScript(dbs);
                }
            }
            catch (Exception ex)
            {
                // The error is reported against the contact and then rethrown, so the exception
                // also leaves ImportGatewayObject after its finally block closes the account item.
                _OnError(contact, string.Format("Error during import contact '{0}': " + ex.Message, (string)contact.Properties["AccountContact_LastName"]));
                throw ex;
            }
            finally
            {
                if (bItem != null && !bItem.IsClosed)
                {
                    bItem.Close();
                }
            }
        }

        /// <summary>
        /// Takes every column whose name does not start with "AccountContact" (compared ignoring
        /// case), and adds the same row's contact as its first line.
        /// </summary>
        private class Account : Gateway.GatewayObject
        {
            public Account(Hashtable items, string key)
            {
                m_Key = key;
                foreach (DictionaryEntry item in items)
                {
                    if (!Convert.ToString(item.Key).StartsWith("AccountContact", StringComparison.InvariantCultureIgnoreCase))
                    {
                        m_Properties.Add(item.Key, item.Value);
                    }
                }

                Lines.Add(new AccountsAndContactsGateway.Contact(items));
            }
        }

        /// <summary>
        /// Keeps only the columns that start with "AccountContact", ignoring case, so
        /// "accountcontact_Email" belongs to the contact.
        /// </summary>
        private class Contact : GatewayObject
        {
            public Contact(Hashtable items)
            {
                foreach (DictionaryEntry item in items)
                {
                    if (Convert.ToString(item.Key).StartsWith("AccountContact", StringComparison.InvariantCultureIgnoreCase))
                    {
                        m_Properties.Add(item.Key, item.Value);
                    }
                }
            }
        }
    }
}
