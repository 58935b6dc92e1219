/*
 * Resolves the customer account of an imported sales document and writes its account ID and, when
 * known, its contact ID. Load reads the required shopAccountKey argument and an optional key
 * prefix. Execute prefixes the shop's account key and passes it to the AccountResolver held in the
 * execution context. When that account cannot be resolved, Execute throws a localizable error that
 * tells the user to import customers first.
 */
using System.Collections.Generic;
using System.Xml.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

using Nortavex.Connectivity.EShop.PhpepperShop;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public class ImportSalesDocumentAccount : MappingItem
    {
        /// <summary>
        /// Load does not set this, so the order number in the error stays empty unless the property
        /// is assigned from outside.
        /// </summary>
        public string ShopSalesDocumentNumber { get; set; }
        public string ShopAccountKey { get; set; }

        public string KeyPrefix { get; protected set; }

        public override void Load(XElement element)
        {
            ShopAccountKey = LoadInArgument(element, "shopAccountKey", true);
            // A missing or empty keyPrefix argument falls back to "PepperEShop_".
            KeyPrefix = LoadInArgument(element, "keyPrefix", false);

            if (string.IsNullOrEmpty(KeyPrefix))
            {
                KeyPrefix = "PepperEShop_";
            }
        }

        public override IEnumerable<string> DestinationProperties
        {
            get
            {
                // Only the account property is listed, so Match ignores the contact property that
                // Execute may also write.
                return new[] { "SalesDocument_Account_ID" };
            }
        }

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            string accountKey = data[ShopAccountKey];

            // The prefix is added only to a non-empty key; null or empty goes to the resolver
            // unchanged. With the default prefix, shop key "1042" becomes "PepperEShop_1042".
            if (!string.IsNullOrEmpty(accountKey))
            {
                accountKey = KeyPrefix + accountKey;
            }

            AccountResolver.Result accountResult = context.GetValue<AccountResolver>().Resolve(Portal, accountKey);

            if (accountResult.HasValue)
            {
                bi.Properties["SalesDocument_Account_ID"].Value = accountResult.AccountId;

                // A contact ID of zero means no contact was found, and the document's contact
                // property is then left unchanged.
                if (accountResult.ContactId != 0)
                {
                    bi.Properties["SalesDocument_AccountContact_ID"].Value = accountResult.ContactId;
                }
            }
            else
            {
                LocalizableException exception = new LocalizableException("EShopSalesDocumentAccountNotResolved", "Sales document [{shopOrderNumber}] refers to an account, which cannot be resolved: [{accountKey}]. Import customers first.");
                
                // Reads the order number from shop data only when a field name for it is
                // configured; otherwise the placeholder is filled with an empty string.
                exception.LocalizableMessage.SetString("shopOrderNumber", string.IsNullOrEmpty(ShopSalesDocumentNumber) ? "" : data[ShopSalesDocumentNumber]);
                exception.LocalizableMessage.SetString("accountKey", accountKey);

                throw exception;
            }
        }
    }
}
