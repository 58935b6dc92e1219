/*
 * Turns a ZUGFeRD CrossIndustryInvoice XML string into an EBillingData invoice with header values
 * and one row per trade line item. IsSuitable screens an XDocument by root name and namespace,
 * ParseEBillingXml deserializes the raw text with XmlSerializer into CrossIndustryInvoiceType, and
 * ParseCrossIndustryDocumentType maps the model. That method fills header fields, collects seller
 * identifiers, checks the currency with the container's ICurrencyCalculator and then builds rows,
 * computing a line's tax through the ITaxCalculator taken from the container at construction when
 * the XML gives none. Dates go through ParseDateTimeTypeDateTimeString, which accepts only format
 * 102.
 */
using Nortavex.Connectivity.eBilling.Interfaces;
using System;
using System.Xml.Linq;
using System.Linq;
using System.Diagnostics;
using System.Xml.Serialization;
using Nortavex.Diagnostics;
using Nortavex.Utils;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Business.FinancialMessages;
using Nortavex.Business.Taxes;

namespace Nortavex.Business.eBilling.ZugFerd.V2._2
{
    internal class ZugFerdXmlParser : IEBillingParser
    {
        /// <summary>
        /// Static, so every parser instance writes to the same trace source.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Logistics.eBilling");

        private readonly ITaxCalculator taxCalculator;

        /// <summary>
        /// The tax calculator is resolved once per instance, so the container must be able to
        /// supply ITaxCalculator before the parser is created.
        /// </summary>
        public ZugFerdXmlParser()
        {
            this.taxCalculator = ContainerFactory.GetItem<ITaxCalculator>();
        }

        /// <summary>
        /// Accepts the document only if some root attribute, such as the xmlns declaration, has
        /// exactly this namespace value ignoring case and the root's local name is
        /// CrossIndustryInvoice.
        /// </summary>
        public bool IsSuitable(XDocument source)
        {
            if (source == null || source.Root == null)
            {
                return false;
            }

            var suitableElementName = "CrossIndustryInvoice";

            var suitableNamespacePostfix = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100";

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
        /// Null or empty text returns null; text that does not deserialize into
        /// CrossIndustryInvoiceType raises one localized exception and the caught exception is not
        /// kept.
        /// </summary>
        public EBillingData ParseEBillingXml(string xmlDoc)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, "XmlDocument serialization started");

            if (string.IsNullOrEmpty(xmlDoc))
            {
                return null;
            }

            CrossIndustryInvoiceType document = null;

            using (var stream = new System.IO.StringReader(xmlDoc))
            {
                var serializer = new XmlSerializer(typeof(CrossIndustryInvoiceType));

                try
                {
                    document = (CrossIndustryInvoiceType)serializer.Deserialize(stream);
                }
                catch (Exception)
                {
                    var ex = new LocalizableException("Iso20022DeserializationFailed", "XML import failed. Input file does not correspond [{schemeName}] scheme");
                    ex.LocalizableMessage.SetString("schemeName", "ZUGFeRD");

                    // Logged at Error level before rethrowing, so the failure is traced even if a
                    // caller swallows the exception.
                    ts.TraceEvent(TraceEventType.Error, 0, ex.Message);
                    throw ex;
                }
            }

            return ParseCrossIndustryDocumentType(document);
        }
        

        /// <summary>
        /// Header fields come from the first payment terms, first payment means and first monetary
        /// amounts; any missing element on these paths throws before rows are read. The currency
        /// check runs before any row is built.
        /// </summary>
        private EBillingData ParseCrossIndustryDocumentType(CrossIndustryInvoiceType document)
        {
            // Initializer expressions run in order, so a bad issue date fails before the due date
            // is parsed.
            var result = new EBillingData()
            {
                DocumentDate = ParseDateTimeTypeDateTimeString(document.ExchangedDocument.IssueDateTime.Item),
                DateDue = ParseDateTimeTypeDateTimeString(document.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.SpecifiedTradePaymentTerms[0].DueDateDateTime.Item),
                Number = document.ExchangedDocument.ID.Value,

                CreditorIban = document.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.SpecifiedTradeSettlementPaymentMeans[0].PayeePartyCreditorFinancialAccount.IBANID.Value,
                Amount = Convert.ToDecimal(document.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.SpecifiedTradeSettlementHeaderMonetarySummation.GrandTotalAmount[0].Value),
                AmountTax = Convert.ToDecimal(document.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.SpecifiedTradeSettlementHeaderMonetarySummation.TaxTotalAmount[0].Value),
            };

            IDType[] sellerTradeParties = document.SupplyChainTradeTransaction.ApplicableHeaderTradeAgreement.SellerTradeParty.GlobalID;

            if (sellerTradeParties != null)
            {
                foreach (var sellerTradeParty in sellerTradeParties)
                {
                    // The null-conditional sends a null entry to the default branch. Known schemes
                    // set BIC or clearing number, a later duplicate overwrites an earlier one, and
                    // unknown schemes are only traced and skipped.
                    switch (sellerTradeParty?.schemeID)
                    {
                        case "0021":
                            result.CreditorBic = sellerTradeParty.Value;
                            break;
                        case "0128":
                            result.CreditorClearingNumber = sellerTradeParty.Value;
                            break;
                        default:
                            ts.TraceEvent(TraceEventType.Information, 0, $"Unsupported {nameof(IDType)}: {sellerTradeParty.schemeID}");
                            break;
                    }
                }
            }

            // The code comes from InvoiceCurrencyCode converted with ToString, and the same string
            // is reported in the error when the lookup fails.
            result.CurrencyCode = document.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.InvoiceCurrencyCode.Value.ToString();

            try
            {
                var currency =
                    ContainerFactory.GetItem<ICurrencyCalculator>().
                        GetCurrency(result.CurrencyCode);
                // Reading Id turns a null lookup result into an exception inside the try, so an
                // unknown code and a failing lookup end in the same localized error.
                var _ = currency.Id;
            }
            catch (Exception)
            {
                var ex = new LocalizableException("EBillingInvoiceParseWrongCurrency", "Invoice can not be imported, because it contains currency, which can not be detected in Prime: [{currencyCode}]. Please, create corresponding currency and reimport invoice");
                ex.LocalizableMessage.SetString("currencyCode", result.CurrencyCode);

                throw ex;
            }

            var includedSupplyChainTradeLineItems = document.SupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem;
            // Capacity matches the line item count; Rows is assigned before the loop, so result
            // holds the list the loop fills.
            var rows = new System.Collections.Generic.List<EBillingDataRow>(includedSupplyChainTradeLineItems.Length);

            result.Rows = rows;

            foreach (var item in includedSupplyChainTradeLineItems)
            {
                // PriceBasis starts at 1 and is replaced only by a BasisQuantity found below.
                EBillingDataRow row = new EBillingDataRow()
                {
                    ProductCode = item.SpecifiedTradeProduct.SellerAssignedID.Value,
                    Quantity = item.SpecifiedLineTradeDelivery.BilledQuantity.Value,
                    UnitCode = item.SpecifiedLineTradeDelivery.BilledQuantity.unitCode,
                    AmountNet = Convert.ToDecimal(item.SpecifiedLineTradeSettlement.SpecifiedTradeSettlementLineMonetarySummation.LineTotalAmount.Value),
                    TaxPercent = item.SpecifiedLineTradeSettlement.ApplicableTradeTax[0].RateApplicablePercent.Value,

                    PriceBasis = 1, // default when no basisQuantity is given
                };

                // The fallback needs TaxPercent and AmountNet, which the initializer above has
                // already set; the first tax entry is used in both branches.
                if (item.SpecifiedLineTradeSettlement.ApplicableTradeTax[0].CalculatedAmount != null)
                {
                    row.AmountTax = Convert.ToDecimal(item.SpecifiedLineTradeSettlement.ApplicableTradeTax[0].CalculatedAmount.Value);
                }
                else
                {
                    ts.Information($"Line without {nameof(row.AmountTax)} during Zugferd document import [{result.Number}]. Calculated manually.");
                    row.AmountTax = taxCalculator.GetTaxNetByPercent(row.TaxPercent, row.AmountNet);
                }

                if (item.AssociatedDocumentLineDocument?.IncludedNote != null && item.AssociatedDocumentLineDocument.IncludedNote.Length > 0)
                {
                    // Content may be null, which leaves Text null for a note without content.
                    row.Text = item.AssociatedDocumentLineDocument.IncludedNote[0].Content?.Value;
                }

                // Without a referenced product the variant code falls back to the product's own
                // SellerAssignedID, so ProductCode and ProductVariantCode are then equal.
                if (item.SpecifiedTradeProduct.IncludedReferencedProduct != null && item.SpecifiedTradeProduct.IncludedReferencedProduct.Length > 0)
                    row.ProductVariantCode = item.SpecifiedTradeProduct.IncludedReferencedProduct[0].SellerAssignedID.Value;
                else
                    row.ProductVariantCode = item.SpecifiedTradeProduct.SellerAssignedID.Value;

                // The gross price block supplies the price before discount, the first allowance's
                // actual amount as PriceDiscount, and a basis quantity.
                if (item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice != null && item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.ChargeAmount != null)
                {
                    row.PriceNetBeforeDiscount = Convert.ToDecimal(item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.ChargeAmount.Value);

                    if (item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge != null && item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge.Length > 0 &&
                        item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge[0].ActualAmount != null)
                    {
                        row.PriceDiscount = Convert.ToDecimal(item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.AppliedTradeAllowanceCharge[0].ActualAmount.Value);
                    }

                    if (item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.BasisQuantity != null)
                    {
                        row.PriceBasis = item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.BasisQuantity.Value;
                    }
                }

                // Running after the gross block, a net BasisQuantity overwrites a gross one: gross
                // basis 10 and net basis 5 give PriceBasis 5, and with neither the row keeps 1.
                if (item.SpecifiedLineTradeAgreement.NetPriceProductTradePrice != null && item.SpecifiedLineTradeAgreement.NetPriceProductTradePrice.ChargeAmount != null)
                {
                    row.PriceNet = Convert.ToDecimal(item.SpecifiedLineTradeAgreement.NetPriceProductTradePrice.ChargeAmount.Value);

                    if (item.SpecifiedLineTradeAgreement.NetPriceProductTradePrice.BasisQuantity != null)
                    {
                        row.PriceBasis = item.SpecifiedLineTradeAgreement.NetPriceProductTradePrice.BasisQuantity.Value;
                    }
                }

                // Every link is null-checked, so a line without an allowance total keeps its
                // default DiscountAmount.
                if (item.SpecifiedLineTradeSettlement?.SpecifiedTradeSettlementLineMonetarySummation?.TotalAllowanceChargeAmount?.Value != null)
                {
                    row.DiscountAmount = Convert.ToDecimal(item.SpecifiedLineTradeSettlement.SpecifiedTradeSettlementLineMonetarySummation.TotalAllowanceChargeAmount.Value);
                }

                rows.Add(row);
            }

            return result;
        }

        /// <summary>
        /// Only format code 102 is accepted, read as eight digits yyyyMMdd with the invariant
        /// culture; other codes are traced and throw NotImplementedException, and malformed text
        /// makes ParseExact throw FormatException.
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
