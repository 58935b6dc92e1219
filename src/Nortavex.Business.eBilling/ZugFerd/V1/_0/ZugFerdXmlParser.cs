/*
 * Turns a ZUGFeRD CrossIndustryDocument XML string into an EBillingData invoice with header values
 * and one row per trade line item. A caller checks an XDocument with IsSuitable, then passes the
 * raw text to ParseEBillingXml, which deserializes it with XmlSerializer into the
 * CrossIndustryDocumentType model and hands the object to ParseCrossIndustryDocumentType. That
 * method reads dates, number, seller identifiers, IBAN, totals and currency, confirms the currency
 * through the container's ICurrencyCalculator, and then maps each line. Parsing problems surface
 * as exceptions rather than partial results; only null or empty input yields null.
 */
using Nortavex.Connectivity.eBilling.Interfaces;
using System;
using Nortavex.Connectivity.eBilling;
using System.Xml.Linq;
using System.Linq;
using System.Diagnostics;
using Nortavex.Business.eBilling.ZugFerd;
using System.Collections.Generic;
using System.Xml.Serialization;
using Nortavex.Diagnostics;
using Nortavex.Utils;
using Nortavex.Business.FinancialMessages;

namespace Nortavex.Business.eBilling.ZugFerd.V1._0
{
    internal class ZugFerdXmlParser : IEBillingParser
    {
        /// <summary>
        /// Static, so every parser instance writes to the same trace source.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Logistics.eBilling");

        /// <summary>
        /// Accepts the document only if the root carries an attribute whose whole value equals the
        /// namespace string, ignoring case, and the root's local name is CrossIndustryDocument; the
        /// namespace prefix on the root name is not checked.
        /// </summary>
        public bool IsSuitable(XDocument source)
        {
            if (source == null || source.Root == null)
            {
                return false;
            }

            var suitableElementName = "CrossIndustryDocument";

            var suitableNamespacePostfix = "urn:ferd:CrossIndustryDocument:invoice:1p0";

            // Namespace declarations are attributes in LINQ to XML, so an xmlns declaration with
            // this value passes; any attribute with that exact value would pass as well.
            if (source.Root.Attributes().All(x => !x.Value.Equals(suitableNamespacePostfix, StringComparison.InvariantCultureIgnoreCase)))
            {
                return false;
            }

            if (!source.Root.Name.LocalName.Equals(suitableElementName, StringComparison.InvariantCultureIgnoreCase))
            {
                return false;
            }

            return true;
        }
        

        /// <summary>
        /// The string is parsed again here rather than reusing the XDocument given to IsSuitable,
        /// so both calls must see the same text.
        /// </summary>
        public EBillingData ParseEBillingXml(string xmlDoc)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, "XmlDocument serialization started");

            if (string.IsNullOrEmpty(xmlDoc))
            {
                return null;
            }

            CrossIndustryDocumentType document = null;

            using (var stream = new System.IO.StringReader(xmlDoc))
            {
                var serializer = new XmlSerializer(typeof(CrossIndustryDocumentType));

                try
                {
                    // Any deserialization error, including malformed XML or a root that does not
                    // match the model's XmlRoot, is replaced by one localized exception; the
                    // caught exception itself is not kept.
                    document = (CrossIndustryDocumentType)serializer.Deserialize(stream);
                }
                catch (Exception)
                {
                    var ex = new LocalizableException("Iso20022DeserializationFailed", "XML import failed. Input file does not correspond [{schemeName}] scheme");
                    ex.LocalizableMessage.SetString("schemeName", "ZUGFeRD");

                    ts.TraceEvent(TraceEventType.Information, 0, ex.Message);
                    throw ex;
                }
            }

            return ParseCrossIndustryDocumentType(document);
        }

        /// <summary>
        /// Header fields are read first, because the rows need no header value but the currency
        /// check must pass before any row is built. Only the first entry is used wherever the model
        /// holds an array.
        /// </summary>
        private EBillingData ParseCrossIndustryDocumentType(CrossIndustryDocumentType document)
        {

            var result = new EBillingData();

            var headerExchangedDocument = document.HeaderExchangedDocument;
            var issueDateTimeItem = headerExchangedDocument.IssueDateTime.Item;
            // Issue date must use format code 102, otherwise ParseDateTimeTypeDateTimeString
            // throws.
            result.DocumentDate = ParseDateTimeTypeDateTimeString(issueDateTimeItem);

            var specifiedTradePaymentTerms = document.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradePaymentTerms[0];
            var dueDateDateTimeItem = specifiedTradePaymentTerms.DueDateDateTime.Item;
            result.DateDue = ParseDateTimeTypeDateTimeString(dueDateDateTimeItem);

            // Seller identifiers come from the first trade agreement only; a null GlobalID array
            // skips the loop and leaves BIC and clearing number unset.
            IDType[] sellerTradeParties = document.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeAgreement[0].SellerTradeParty.GlobalID;

            for (int i = 0; sellerTradeParties != null && i < sellerTradeParties.Length; i++)
            {
                // Each schemeID sets one creditor field, so a later entry with the same scheme
                // overwrites an earlier one. Any scheme other than the two handled here aborts the
                // whole import.
                switch(sellerTradeParties[i].schemeID)
                {
                    case "0021":
                        result.CreditorBic = sellerTradeParties[i].Value;
                        break;
                    case "0128":
                        result.CreditorClearingNumber = sellerTradeParties[i].Value;
                        break;
                    default:
                        ts.TraceEvent(TraceEventType.Information, 0, "Unsupported IDType: " + sellerTradeParties[i].schemeID);
                        throw new NotImplementedException("ZugFerd IDType in the format, which differs from 0021 and 0128");

                }
            }

            result.Number = document.HeaderExchangedDocument.ID.Value;

            var specifiedTradeSettlementPaymentMeans = document.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementPaymentMeans[0];
            result.CreditorIban = specifiedTradeSettlementPaymentMeans.PayeePartyCreditorFinancialAccount.IBANID.Value;

            result.Amount = document.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.GrandTotalAmount[0].Value;
            result.AmountTax = document.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.TaxTotalAmount[0].Value;
            // The currency code comes from the grand total's currencyID attribute, not from a
            // separate currency element.
            result.CurrencyCode = document.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.GrandTotalAmount[0].currencyID;

            try
            {
                var currency =
                    ContainerFactory.GetItem<ICurrencyCalculator>().
                        GetCurrency(result.CurrencyCode);
                // Reading Id turns a null lookup result into an exception inside the try, so an
                // unknown code and a failing lookup both end in the same localized error.
                var _ = currency.Id;
            }
            catch (Exception)
            {
                var ex = new LocalizableException("EBillingInvoiceParseWrongCurrency", "Invoice can not be imported, because it contains currency, which can not be detected in Prime: [{currencyCode}]. Please, create corresponding currency and reimport invoice");
                ex.LocalizableMessage.SetString("currencyCode", result.CurrencyCode);

                throw ex;
            }


            var includedSupplyChainTradeLineItems = document.SpecifiedSupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem;
            // Capacity matches the line item count; Rows is assigned before the loop, so result
            // holds the same list the loop fills.
            var rows = new List<EBillingDataRow>(includedSupplyChainTradeLineItems.Length);

            result.Rows = rows;

            foreach (var item in includedSupplyChainTradeLineItems)
            {
                // Every row requires SellerAssignedID on both the product and its first referenced
                // product, plus a first tax entry and a first line total; a missing one throws.
                EBillingDataRow row = new EBillingDataRow()
                {
                    ProductCode = item.SpecifiedTradeProduct.SellerAssignedID.Value,
                    ProductVariantCode = item.SpecifiedTradeProduct.IncludedReferencedProduct[0].SellerAssignedID.Value,
                    Quantity = item.SpecifiedSupplyChainTradeDelivery.BilledQuantity.Value,
                    UnitCode = item.SpecifiedSupplyChainTradeDelivery.BilledQuantity.unitCode,
                    AmountTax = item.SpecifiedSupplyChainTradeSettlement.ApplicableTradeTax[0].CalculatedAmount[0].Value,
                    AmountNet = item.SpecifiedSupplyChainTradeSettlement.SpecifiedTradeSettlementMonetarySummation.LineTotalAmount[0].Value,
                    TaxPercent = item.SpecifiedSupplyChainTradeSettlement.ApplicableTradeTax[0].ApplicablePercent.Value,

                    PriceBasis = 1, // for XML the priceBasis value is 1.0 (as there is no basisQuantity for input XML)
                };

                // Text is taken from the first note's first content only, and stays unset when
                // either array is null or empty.
                if (item.AssociatedDocumentLineDocument?.IncludedNote != null && item.AssociatedDocumentLineDocument.IncludedNote.Length > 0
                        && item.AssociatedDocumentLineDocument.IncludedNote[0].Content != null && item.AssociatedDocumentLineDocument.IncludedNote[0].Content.Length > 0)
                {
                    row.Text = item.AssociatedDocumentLineDocument.IncludedNote[0].Content[0].Value;
                }

                // Comparing with true treats a null anywhere in the chain as no gross price,
                // leaving PriceNetBeforeDiscount unset.
                if (item.SpecifiedSupplyChainTradeAgreement.GrossPriceProductTradePrice?.FirstOrDefault()?.ChargeAmount?.Any() == true)
                {
                    row.PriceNetBeforeDiscount = item.SpecifiedSupplyChainTradeAgreement.GrossPriceProductTradePrice[0].ChargeAmount[0].Value;
                }

                if (item.SpecifiedSupplyChainTradeAgreement.NetPriceProductTradePrice?.FirstOrDefault()?.ChargeAmount.Any() == true)
                {
                    row.PriceNet = item.SpecifiedSupplyChainTradeAgreement.NetPriceProductTradePrice[0].ChargeAmount[0].Value;
                }

                rows.Add(row);
            }

            return result;
        }

        /// <summary>
        /// Only format code 102 is accepted, read as eight digits yyyyMMdd with the invariant
        /// culture; text of another shape makes ParseExact throw FormatException.
        /// </summary>
        private DateTime ParseDateTimeTypeDateTimeString(DateTimeTypeDateTimeString item)
        {
            string format = item.format;

            if (format == "102")
            {
                return DateTime.ParseExact(item.Value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture);
            }
            else
            {
                ts.TraceEvent(TraceEventType.Information, 0, "Unsupported dateTimeType: " + item.format);
                throw new NotImplementedException("ZugFerd dateTime in the format, which differs from 102");
            }
        }
    }
}
