/*
 * Resolves an incoming sales document's currency key to a currency ID through
 * CurrencyCalculatorFactory and stores it on the business item. Any failure of the lookup is
 * traced and replaced by a localizable error that names the order and the currency.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Xml.Linq;
    using Nortavex.Business;
    using OblaTec.BW2Browser.BusinessObjects;
    using Nortavex.Diagnostics.Extensions;

    public class ImportSalesDocumentCurrency: MappingItem
    {
        /// <summary>
        /// Load does not set this property, so the caller must set it for the order number to
        /// appear in the error; otherwise an empty string is used.
        /// </summary>
        public string ShopSalesDocumentNumber { get; set; }
        public string ShopCurrencyKey { get; set; }

        public override void Load(XElement element)
        {
            ShopCurrencyKey = LoadInArgument(element, "shopCurrencyKey", true);
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new [] { "SalesDocument_Currency_ID" }; }
        }

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            string currencyKey = data[ShopCurrencyKey];
            try {
                bi.Properties["SalesDocument_Currency_ID"].Value = CurrencyCalculatorFactory.Instance.GetCurrency(currencyKey).Id;
            }
            catch(Exception ex) {
                // Only the caught exception's message reaches the trace; the thrown exception
                // carries the localized text instead.
                ts.TraceEvent(TraceEventType.Error, 1, ex.Message);
                var ex2 = new LocalizableException("EShopSalesDocumentCurrencyNotResolved", "Sales document [{shopOrderNumber}] refers to a currency, which cannot be resolved: [{currency}].");
                ex2.LocalizableMessage.SetString("shopOrderNumber", string.IsNullOrEmpty(ShopSalesDocumentNumber) ? "" : data[ShopSalesDocumentNumber]);
                ex2.LocalizableMessage.SetString("currency", currencyKey);
                throw ex2;
            }
        }
    }
}
