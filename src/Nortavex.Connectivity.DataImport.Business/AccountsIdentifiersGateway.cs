/*
 * Creates identifier records for existing accounts from import rows, and only in create mode. For
 * each row, ImportBusinessItem asks GetIdentifier for the account key in the first header field
 * and the identifier in the second. The row is skipped when that pair already resolves or when the
 * key matches no account. Otherwise the identifiers are created and the pair is registered, so a
 * repeat later in the same import is skipped. ImportItems must reload both resolvers and build the
 * helper before the base class walks the rows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.SharedClasses;
using Nortavex.ObjectModel;

namespace Nortavex.Connectivity.DataImport
{
    public class AccountsIdentifiersGateway : Gateway, IGateway
    {
        private IdentifierHelper m_IdentifierHelper;
        private KeyFieldTableResolver m_AccountsResolver;
        /// <summary>
        /// Fixed language code passed to both the identifier helper and its language resolver in
        /// ImportItems.
        /// </summary>
        private readonly string m_LanguageCode = "D";

        public AccountsIdentifiersGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)  : base(p, config, resolver, itemResolver) 
        {
            // Any option other than CreateAlways is rejected at construction, so existing
            // identifiers are never updated by this gateway.
            if (config.Option != ImportOption.CreateAlways)
            {
                throw new ArgumentException("Unsupported create/update option. Supported: Create Data");
            }

            if (itemResolver == null)
            {
                // The key fields match the triple later passed to RegisterItem: interface key,
                // identifier code, account ID.
                m_ItemResolver = new AccountIdentifiersResolver(p, new[] {"Account_InterfaceKey1", "Dimension_Code", "Account_ID"});
            }

            // Maps an account interface key to its account record; GetIdentifier reads the account
            // ID from it.
            m_AccountsResolver = new KeyFieldTableResolver(p, "Account_InterfaceKey1");
        }

        protected override void CheckFields()
        {           
        }

        protected override void ImportItems(XDocument XMLData)
        {
            m_ItemResolver.Initialize();
            m_AccountsResolver.Initialize();
            m_IdentifierHelper = new ConstructionProjectIdentifierHelper(m_Portal, m_LanguageCode, new LanguageCodeResolver(m_Portal, m_LanguageCode));
            base.ImportItems(XMLData);
        }

        protected override void ImportBusinessItem(Hashtable items, DBScript dbs)
        {
            long accountID = 0L;
            long accountKey = 0L;
            string identifier = string.Empty;

            if (GetIdentifier(ref accountKey, ref accountID, ref identifier, items))
            {
                m_IdentifierHelper.CreateIdentifiers(dbs, accountID, identifier);
                // Registering the new triple makes a later row with the same key and identifier
                // resolve, so that row is ignored.
                m_ItemResolver.RegisterItem(0, new [] {accountKey.ToString(), identifier, accountID.ToString()} );
                _OnCreateItem(items, null);
            }
            else
            {
                _OnIgnoreItem(items, null);
            }
        }

        private bool GetIdentifier(ref long accountKey, ref long accountID, ref string identifier, Hashtable items)
        {
            // Convert.ToInt64 turns a null value into 0, which the next check treats as no key.
            accountKey = Convert.ToInt64(items[m_Fields[0]]);
            identifier = items[m_Fields[1]].ToString();

            if ((accountKey != 0L) && !string.IsNullOrEmpty(identifier))
            {
                // A non-null result means this account already carries this identifier.
                if ( m_ItemResolver.ResolveID(new[] { accountKey.ToString(), identifier }) == null)
                {
                    ItemUniqueId accId = null;
                    accId = m_AccountsResolver.ResolveID(new[] { accountKey.ToString() });
                    if (accId != null)
                    {
                        accountID = accId.Id;
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        private class AccountIdentifiersResolver : KeyFieldTableResolver
        {
            public AccountIdentifiersResolver(Portal p, IEnumerable<string> fields) : base(p, fields) {}

            public override void Initialize()
            {
                // Loads every existing account-to-dimension link through the additional relations
                // table without updating the portal cache; the change list is cleared so each
                // import starts from the current database state.
                string statement = "SELECT Dimension_ID, Account_InterfaceKey1, Dimension_Code, Account_ID FROM terpDimensions";
                statement += " INNER JOIN terpItemsAdditionalRelations ON Dimension_ID = ItemAdditionalRelation_Related_Item_ID";
                statement += " INNER JOIN terpAccounts ON Account_ID = ItemAdditionalRelation_Item_ID";
                m_ExistingItemsTable = m_Portal.GetTableNoCacheUpdate(statement);
                m_ChangeList.Clear();
            }
        }

    }
}
