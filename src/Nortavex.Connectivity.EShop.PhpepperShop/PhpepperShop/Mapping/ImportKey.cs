/*
 * Maps a shop key onto the key property of a business item by adding a prefix. When a target
 * column is given, Load checks that it belongs to one of the fixed tables in
 * PrimeBusinessItemTables. Execute sets the key on a new item; on an existing item it only checks
 * that the stored key equals the computed one, so an item's key is never changed. GetValue is the
 * inverse of the prefix removal in ExportCustomerKey.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using OblaTec.BW2Browser.BusinessObjects;
    using Nortavex.BW2Client.Extensions;

    public class ImportKey: ImportProperty
    {
        public const string KeyDefaultPrefix = "PepperEShop_";

        public string KeyPrefix { get; protected set; }

        public override void Load(XElement element)
        {
            ShopName = LoadInArgument(element, "shopKey", true);
            KeyPrefix = LoadInArgument(element, "keyPrefix", false);
            if(string.IsNullOrEmpty(KeyPrefix)) {
                KeyPrefix = KeyDefaultPrefix;
            }
            // A mapping without primeKey still loads, but it throws InvalidOperationException on
            // Execute.
            PrimeName = LoadOutArgument(element, "primeKey", false);
            if(!string.IsNullOrEmpty(PrimeName)) {
                AssertPrimeNameIsValid();
            }
        }



        /// <summary>
        /// A new array is built on every access.
        /// </summary>
        protected IList<string> PrimeBusinessItemTables
        {
            get { return new[] { 
                "terpAccounts", "terpAccounts2",
                "terpAccountsContacts", "terpAccountsContacts2",
                "terpSalesDocuments", "terpSalesDocuments2"
            }; }
        }

        protected void AssertPrimeNameIsValid()
        {
            var table = Portal.ConfigurationInfo.GetTableByColumn(PrimeName);
            if(string.IsNullOrEmpty(table)) {
                throw new ArgumentException(string.Format("No table has been found for item mapping key [{0}]", PrimeName));
            }
            bool match = false;
            foreach(var x in PrimeBusinessItemTables) {
                // Table names are compared case-insensitively.
                if(string.Compare(table, x, true) == 0) {
                    match = true;
                    break;
                }
            }
            if(!match) {
                throw new ArgumentException(string.Format("Table [{0}] found for item mapping key [{1}] is invalid", table, PrimeName));
            }
        }

        public override bool Match(MappingItem other)
        {
            if(base.Match(other)) {
                return true;
            }
            return other is ImportKey;
        }

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            if(string.IsNullOrEmpty(PrimeName)) {
                throw new InvalidOperationException("Prime key field is not defined");
            }
            string key = GetValue(data);
            // A zero ID marks an item that is not yet stored. Such an item takes the key, and an
            // empty key is rejected.
            if(bi.ID == 0L) {
                if(!string.IsNullOrEmpty(key)) {
                    bi.Properties[PrimeName].Value = key;
                }
                else {
                    throw new ArgumentException("Key cannot be empty");
                }
            }
            else {
                string currentKey = Convert.ToString(bi.Properties[PrimeName].Value);
                // string.Compare is case-sensitive here, so "P_ab" and "P_AB" count as different
                // keys.
                if(string.Compare(currentKey, key) != 0) {
                    throw new InvalidOperationException(string.Format("Wrong assigned key value. Expected [{0}], actual [{1}]", key, currentKey));
                }
            }
        }

        public string GetValue(IShopData data)
        {
            string value = data[ShopName];
            // A null or empty shop key is returned without the prefix. With prefix "P_", "17"
            // becomes "P_17", but "" stays "" and Execute then rejects it for a new item.
            if(!string.IsNullOrEmpty(value)) {
                value = KeyPrefix + value;
            }
            return value;
        }
    }
}
