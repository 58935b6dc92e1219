/*
 * Imports account relations, each linking a first account and a personnel record to a second
 * account or an account contact. ParseHeader reads field names from header attribute values and
 * renames three source names to the relation's own fields. ImportItems initializes the three
 * lookup resolvers and then runs the base import. SetProperty turns account numbers, contact
 * interface keys and personnel short names from the file into item IDs, and fails the row when a
 * lookup finds nothing. All other properties go through the base handling unchanged.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Connectivity.DataImport
{
    internal class AccountsRelationsGateway : Gateway, IGateway
    {
        /// <summary>
        /// Lookup resolvers keyed by the values the import file carries (account number, personnel
        /// short name, contact interface key), not by IDs.
        /// </summary>
        KeyFieldTableResolver m_AccountsResolver;
        KeyFieldTableResolver m_EmployeesResolver;
        KeyFieldTableResolver m_AccountContactsResolver;
        public AccountsRelationsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = "85d6ff73-49e1-4da6-a86a-c7e786c0b822";
            // With no item resolver supplied, existing relations are matched on the pair of first
            // account and personnel, through the joined query in AccountRelationsResolver.
            if (itemResolver == null)
                m_ItemResolver = new AccountRelationsResolver(p, new string[] { "AccountRelation_First_Account_ID", "AccountRelation_Personnel_ID" });
            m_AccountsResolver = new KeyFieldTableResolver(p, "Account_Number");
            m_EmployeesResolver = new KeyFieldTableResolver(p, "Personnel_ShortName");
            m_AccountContactsResolver = new KeyFieldTableResolver(p, "AccountContact_InterfaceKey1");
        }

        protected override void ParseHeader(XElement header)
        {
            // Cleared first so that a repeated header parse does not keep fields from an earlier
            // one.
            m_Fields.Clear();
            int i = 0;
            // Each attribute's value, not its name, is the field name. For example, values
            // Account_InterfaceKey1 and AccountRelation_Account_ID become field 0
            // AccountRelation_First_Account_ID and field 1 AccountRelation_Second_Account_ID.
            foreach (XAttribute xAt in header.Attributes())
            {
                string fieldName = xAt.Value.Trim();
                // The value is trimmed, so a whitespace-only value counts as empty and aborts the
                // whole header.
                if (fieldName != "")
                {
                    switch (fieldName)
                    {
                        case "Account_InterfaceKey1":
                            fieldName = "AccountRelation_First_Account_ID";
                            break;
                        case "AccountRelation_Account_ID":
                            fieldName = "AccountRelation_Second_Account_ID";
                            break;
                        case "AccountRelation_AccountContact_ID":
                            fieldName = "AccountRelation_Second_AccountContact_ID";
                            break;
                        default:
                            break;
                    }
                    m_Fields.Add(i++, fieldName);
                }
                else
                    throw new ArgumentException("One of the field's name is empty");
            }
        }

        /// <summary>
        /// An empty override, so the base field check does not run for this gateway.
        /// </summary>
        protected override void CheckFields()
        {
        }

        protected override void ImportItems(XDocument XMLData)
        {
            // Each resolver is initialized on every call, before the base import runs.
            m_AccountsResolver.Initialize();
            m_EmployeesResolver.Initialize();
            m_AccountContactsResolver.Initialize();
            base.ImportItems(XMLData);
        }

        protected override void SetProperty(BusinessItem bItem, OblaTec.BW2Browser.Infos.PropertyInfo prop, string value)
        {
            ItemUniqueId id = null;
            switch (prop.Name)
            {
                // Both account fields resolve through the same account-number lookup. An unmatched
                // value throws ArgumentException, so the row fails instead of getting an empty
                // reference.
                case "AccountRelation_First_Account_ID":
                case "AccountRelation_Second_Account_ID":
                    id = m_AccountsResolver.ResolveID(new[] { value });
                    if (id == null)
                        throw new ArgumentException(string.Format("Account with number '{0}' not found", value));
                    break;
                case "AccountRelation_Second_AccountContact_ID":
                    id = m_AccountContactsResolver.ResolveID(new[] { value });
                    if (id == null)
                        throw new ArgumentException(string.Format("Contact with number '{0}' not found", value));
                    break;
                case "AccountRelation_Personnel_ID":
                    id = m_EmployeesResolver.ResolveID(new[] { value });
                    if (id == null)
                        throw new ArgumentException(string.Format("Employer '{0}' not found", value));
                    break;
                // Non-reference properties go to the base handling and return early, so the
                // assignment below runs only after a successful lookup.
                default:
                    base.SetProperty(bItem, prop, value);
                    return;
            }
            // The resolved numeric ID is stored, not the raw file value.
            bItem.Properties[prop.Name].ManagedValue = id.Id;          
        }

        private class AccountRelationsResolver : KeyFieldTableResolver
        {
            public AccountRelationsResolver(Portal p, IEnumerable<string> fields)
                : base(p, fields)
            {
            }

            /// <summary>
            /// Loads existing relations with account number and personnel short name aliased to the
            /// key field names, so they compare directly with raw file values. The inner joins
            /// leave out relations whose account or personnel row is missing, and the change list
            /// is cleared on each load.
            /// </summary>
            public override void Initialize()
            {
                string query = "SELECT AccountRelation_ID, Account_Number AS AccountRelation_First_Account_ID, Personnel_ShortName AS AccountRelation_Personnel_ID FROM terpAccountsRelations";
                query += " INNER JOIN terpPersonnels ON AccountRelation_Personnel_ID = Personnel_ID";
                query += " INNER JOIN terpAccounts ON Account_ID = AccountRelation_First_Account_ID";
                m_ExistingItemsTable = m_Portal.GetTableNoCacheUpdate(query);
                m_ChangeList.Clear();
            }
        }
    }
}
