/*
 * Checks the e-invoice parser against two embedded invoices: one in the Cross Industry Invoice
 * form with an EN 16931 guideline, and one in the older ZUGFeRD 1.0 comfort form. Further cases
 * are variants of these two made by string replacement. Parse asks the factory for a parser that
 * suits the XML text and reads the text into EBillingData, whose header fields and Rows are then
 * asserted. The constructor registers mocked tax and currency calculators in the shared
 * ContainerFactory; the tax expected for the line that carries none and the refusal of USD both
 * follow from those mocks. Unknown formats, currencies, seller id schemes and date formats are all
 * expected to throw.
 */
using System;
using System.Linq;
using Moq;
using Nortavex.Business.Taxes;
using Nortavex.Connectivity.eBilling.Interfaces;
using Xunit;

namespace Nortavex.Business.eBilling.Tests
{
    public class ZugferdParserTests
    {
        /// <summary>
        /// The first line has a gross price of 120 less a 20 allowance, a net price of 100 per 2
        /// hours and 4 hours billed. That gives 4 × 100 / 2 = 200 net and 4 × 20 = 80 discount,
        /// matching its summation, and 7.7 % of 200 is its 15.40 tax. The second line carries no
        /// CalculatedAmount. Header tax 16.65 is 15.40 plus 1.25, and 250 + 16.65 = 266.65.
        /// </summary>
        private const string FacturX = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<rsm:CrossIndustryInvoice xmlns:rsm=""urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100""
    xmlns:ram=""urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100""
    xmlns:udt=""urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100"">
  <rsm:ExchangedDocumentContext>
    <ram:GuidelineSpecifiedDocumentContextParameter><ram:ID>urn:cen.eu:en16931:2017</ram:ID></ram:GuidelineSpecifiedDocumentContextParameter>
  </rsm:ExchangedDocumentContext>
  <rsm:ExchangedDocument>
    <ram:ID>RE-2026-0042</ram:ID>
    <ram:TypeCode>380</ram:TypeCode>
    <ram:IssueDateTime><udt:DateTimeString format=""102"">20261201</udt:DateTimeString></ram:IssueDateTime>
  </rsm:ExchangedDocument>
  <rsm:SupplyChainTradeTransaction>
    <ram:IncludedSupplyChainTradeLineItem>
      <ram:AssociatedDocumentLineDocument><ram:LineID>1</ram:LineID><ram:IncludedNote><ram:Content>Consulting</ram:Content></ram:IncludedNote></ram:AssociatedDocumentLineDocument>
      <ram:SpecifiedTradeProduct>
        <ram:SellerAssignedID>SRV</ram:SellerAssignedID>
        <ram:IncludedReferencedProduct><ram:SellerAssignedID>SRV-H</ram:SellerAssignedID></ram:IncludedReferencedProduct>
      </ram:SpecifiedTradeProduct>
      <ram:SpecifiedLineTradeAgreement>
        <ram:GrossPriceProductTradePrice>
          <ram:ChargeAmount>120.00</ram:ChargeAmount>
          <ram:BasisQuantity unitCode=""HUR"">1</ram:BasisQuantity>
          <ram:AppliedTradeAllowanceCharge><ram:ChargeIndicator><udt:Indicator>false</udt:Indicator></ram:ChargeIndicator><ram:ActualAmount>20.00</ram:ActualAmount></ram:AppliedTradeAllowanceCharge>
        </ram:GrossPriceProductTradePrice>
        <ram:NetPriceProductTradePrice><ram:ChargeAmount>100.00</ram:ChargeAmount><ram:BasisQuantity unitCode=""HUR"">2</ram:BasisQuantity></ram:NetPriceProductTradePrice>
      </ram:SpecifiedLineTradeAgreement>
      <ram:SpecifiedLineTradeDelivery><ram:BilledQuantity unitCode=""HUR"">4</ram:BilledQuantity></ram:SpecifiedLineTradeDelivery>
      <ram:SpecifiedLineTradeSettlement>
        <ram:ApplicableTradeTax><ram:CalculatedAmount>15.40</ram:CalculatedAmount><ram:TypeCode>VAT</ram:TypeCode><ram:BasisAmount>200.00</ram:BasisAmount><ram:CategoryCode>S</ram:CategoryCode><ram:RateApplicablePercent>7.7</ram:RateApplicablePercent></ram:ApplicableTradeTax>
        <ram:SpecifiedTradeSettlementLineMonetarySummation><ram:LineTotalAmount>200.00</ram:LineTotalAmount><ram:TotalAllowanceChargeAmount>80.00</ram:TotalAllowanceChargeAmount></ram:SpecifiedTradeSettlementLineMonetarySummation>
      </ram:SpecifiedLineTradeSettlement>
    </ram:IncludedSupplyChainTradeLineItem>
    <ram:IncludedSupplyChainTradeLineItem>
      <ram:AssociatedDocumentLineDocument><ram:LineID>2</ram:LineID></ram:AssociatedDocumentLineDocument>
      <ram:SpecifiedTradeProduct><ram:SellerAssignedID>BOOK</ram:SellerAssignedID></ram:SpecifiedTradeProduct>
      <ram:SpecifiedLineTradeAgreement><ram:NetPriceProductTradePrice><ram:ChargeAmount>50.00</ram:ChargeAmount></ram:NetPriceProductTradePrice></ram:SpecifiedLineTradeAgreement>
      <ram:SpecifiedLineTradeDelivery><ram:BilledQuantity unitCode=""C62"">1</ram:BilledQuantity></ram:SpecifiedLineTradeDelivery>
      <ram:SpecifiedLineTradeSettlement>
        <ram:ApplicableTradeTax><ram:TypeCode>VAT</ram:TypeCode><ram:CategoryCode>S</ram:CategoryCode><ram:RateApplicablePercent>2.5</ram:RateApplicablePercent></ram:ApplicableTradeTax>
        <ram:SpecifiedTradeSettlementLineMonetarySummation><ram:LineTotalAmount>50.00</ram:LineTotalAmount></ram:SpecifiedTradeSettlementLineMonetarySummation>
      </ram:SpecifiedLineTradeSettlement>
    </ram:IncludedSupplyChainTradeLineItem>
    <ram:ApplicableHeaderTradeAgreement>
      <ram:SellerTradeParty>
        <ram:GlobalID schemeID=""0021"">POFICHBEXXX</ram:GlobalID>
        <ram:GlobalID schemeID=""0128"">9000</ram:GlobalID>
        <ram:GlobalID schemeID=""0088"">4000001000005</ram:GlobalID>
        <ram:Name>Muster AG</ram:Name>
      </ram:SellerTradeParty>
      <ram:BuyerTradeParty><ram:Name>Beispiel GmbH</ram:Name></ram:BuyerTradeParty>
    </ram:ApplicableHeaderTradeAgreement>
    <ram:ApplicableHeaderTradeDelivery />
    <ram:ApplicableHeaderTradeSettlement>
      <ram:InvoiceCurrencyCode>CHF</ram:InvoiceCurrencyCode>
      <ram:SpecifiedTradeSettlementPaymentMeans><ram:TypeCode>58</ram:TypeCode><ram:PayeePartyCreditorFinancialAccount><ram:IBANID>CH9300762011623852957</ram:IBANID></ram:PayeePartyCreditorFinancialAccount></ram:SpecifiedTradeSettlementPaymentMeans>
      <ram:SpecifiedTradePaymentTerms><ram:DueDateDateTime><udt:DateTimeString format=""102"">20261231</udt:DateTimeString></ram:DueDateDateTime></ram:SpecifiedTradePaymentTerms>
      <ram:SpecifiedTradeSettlementHeaderMonetarySummation>
        <ram:LineTotalAmount>250.00</ram:LineTotalAmount>
        <ram:TaxBasisTotalAmount>250.00</ram:TaxBasisTotalAmount>
        <ram:TaxTotalAmount currencyID=""CHF"">16.65</ram:TaxTotalAmount>
        <ram:GrandTotalAmount>266.65</ram:GrandTotalAmount>
        <ram:DuePayableAmount>266.65</ram:DuePayableAmount>
      </ram:SpecifiedTradeSettlementHeaderMonetarySummation>
    </ram:ApplicableHeaderTradeSettlement>
  </rsm:SupplyChainTradeTransaction>
</rsm:CrossIndustryInvoice>";

        /// <summary>
        /// One line of 20 pieces at 9.90 gives 20 × 9.90 = 198.00, and 19 % of that is 37.62, the
        /// line and header tax. The currency appears only as currencyID attributes, with no
        /// InvoiceCurrencyCode element, and the seller's only GlobalID uses scheme 0021.
        /// </summary>
        private const string Zugferd1 = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<rsm:CrossIndustryDocument xmlns:rsm=""urn:ferd:CrossIndustryDocument:invoice:1p0""
    xmlns:ram=""urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12""
    xmlns:udt=""urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15"">
  <rsm:SpecifiedExchangedDocumentContext>
    <ram:GuidelineSpecifiedDocumentContextParameter><ram:ID>urn:ferd:CrossIndustryDocument:invoice:1p0:comfort</ram:ID></ram:GuidelineSpecifiedDocumentContextParameter>
  </rsm:SpecifiedExchangedDocumentContext>
  <rsm:HeaderExchangedDocument>
    <ram:ID>471102</ram:ID>
    <ram:Name>RECHNUNG</ram:Name>
    <ram:TypeCode>380</ram:TypeCode>
    <ram:IssueDateTime><udt:DateTimeString format=""102"">20130305</udt:DateTimeString></ram:IssueDateTime>
  </rsm:HeaderExchangedDocument>
  <rsm:SpecifiedSupplyChainTradeTransaction>
    <ram:ApplicableSupplyChainTradeAgreement>
      <ram:SellerTradeParty><ram:GlobalID schemeID=""0021"">GENODEF1M04</ram:GlobalID><ram:Name>Lieferant GmbH</ram:Name></ram:SellerTradeParty>
    </ram:ApplicableSupplyChainTradeAgreement>
    <ram:ApplicableSupplyChainTradeSettlement>
      <ram:SpecifiedTradeSettlementPaymentMeans><ram:TypeCode>31</ram:TypeCode><ram:PayeePartyCreditorFinancialAccount><ram:IBANID>DE08700901001234567890</ram:IBANID></ram:PayeePartyCreditorFinancialAccount></ram:SpecifiedTradeSettlementPaymentMeans>
      <ram:SpecifiedTradePaymentTerms><ram:DueDateDateTime><udt:DateTimeString format=""102"">20130404</udt:DateTimeString></ram:DueDateDateTime></ram:SpecifiedTradePaymentTerms>
      <ram:SpecifiedTradeSettlementMonetarySummation>
        <ram:LineTotalAmount currencyID=""EUR"">198.00</ram:LineTotalAmount>
        <ram:TaxTotalAmount currencyID=""EUR"">37.62</ram:TaxTotalAmount>
        <ram:GrandTotalAmount currencyID=""EUR"">235.62</ram:GrandTotalAmount>
      </ram:SpecifiedTradeSettlementMonetarySummation>
    </ram:ApplicableSupplyChainTradeSettlement>
    <ram:IncludedSupplyChainTradeLineItem>
      <ram:AssociatedDocumentLineDocument><ram:LineID>1</ram:LineID><ram:IncludedNote><ram:Content>Trennblätter A4</ram:Content></ram:IncludedNote></ram:AssociatedDocumentLineDocument>
      <ram:SpecifiedSupplyChainTradeAgreement>
        <ram:GrossPriceProductTradePrice><ram:ChargeAmount currencyID=""EUR"">9.90</ram:ChargeAmount></ram:GrossPriceProductTradePrice>
        <ram:NetPriceProductTradePrice><ram:ChargeAmount currencyID=""EUR"">9.90</ram:ChargeAmount></ram:NetPriceProductTradePrice>
      </ram:SpecifiedSupplyChainTradeAgreement>
      <ram:SpecifiedSupplyChainTradeDelivery><ram:BilledQuantity unitCode=""C62"">20.0000</ram:BilledQuantity></ram:SpecifiedSupplyChainTradeDelivery>
      <ram:SpecifiedSupplyChainTradeSettlement>
        <ram:ApplicableTradeTax><ram:CalculatedAmount currencyID=""EUR"">37.62</ram:CalculatedAmount><ram:TypeCode>VAT</ram:TypeCode><ram:ApplicablePercent>19.00</ram:ApplicablePercent></ram:ApplicableTradeTax>
        <ram:SpecifiedTradeSettlementMonetarySummation><ram:LineTotalAmount currencyID=""EUR"">198.00</ram:LineTotalAmount></ram:SpecifiedTradeSettlementMonetarySummation>
      </ram:SpecifiedSupplyChainTradeSettlement>
      <ram:SpecifiedTradeProduct>
        <ram:SellerAssignedID>TB100A4</ram:SellerAssignedID>
        <ram:IncludedReferencedProduct><ram:SellerAssignedID>TB100A4-W</ram:SellerAssignedID></ram:IncludedReferencedProduct>
      </ram:SpecifiedTradeProduct>
    </ram:IncludedSupplyChainTradeLineItem>
  </rsm:SpecifiedSupplyChainTradeTransaction>
</rsm:CrossIndustryDocument>";

        private static readonly object ContainerLock = new object();

        /// <summary>
        /// xUnit creates a fresh instance for each test, so these registrations run again before
        /// every test.
        /// </summary>
        public ZugferdParserTests()
        {
            var taxCalculator = new Mock<ITaxCalculator>();
            // GetTaxNetByPercent(percent, amount) returns amount × percent / 100 rounded to two
            // places; for example, 2.5 and 50 give 1.25.
            taxCalculator.Setup(t => t.GetTaxNetByPercent(It.IsAny<decimal>(), It.IsAny<decimal>()))
                .Returns((decimal percent, decimal amount) => Math.Round(amount * percent / 100m, 2));
            var currencyCalculator = new Mock<ICurrencyCalculator>();
            // Only CHF and EUR are set up; any other code gets the mock's default value instead of
            // a currency.
            currencyCalculator.Setup(c => c.GetCurrency("CHF")).Returns(new Currency(1, "CHF", 1, 2, 0.01m, 0.05m, 0.01m, 0.01m));
            currencyCalculator.Setup(c => c.GetCurrency("EUR")).Returns(new Currency(2, "EUR", 1, 2, 0.01m, 0.01m, 0.01m, 0.01m));

            // The lambdas return the same mock object each time they are called, so every
            // resolution within one test shares it.
            ContainerFactory.RegisterInstance<ITaxCalculator>(x => taxCalculator.Object);
            ContainerFactory.RegisterInstance<ICurrencyCalculator>(x => currencyCalculator.Object);
        }

        /// <summary>
        /// The factory picks the parser from the XML text, and the same text is then handed to that
        /// parser. A root the factory doesn't know is refused already in GetZugferdParser.
        /// </summary>
        private static EBillingData Parse(string xml)
        {
            return new ZugferdParserFactory().GetZugferdParser(xml).ParseEBillingXml(xml);
        }

        [Fact]
        public void FacturXInvoiceIsReadIntoHeaderAndLines()
        {
            var data = Parse(FacturX);

            Assert.Equal("RE-2026-0042", data.Number);
            // Dates come from format-102 strings, read as year, month and day: 20261201 gives 1
            // December 2026.
            Assert.Equal(new DateTime(2026, 12, 1), data.DocumentDate);
            Assert.Equal(new DateTime(2026, 12, 31), data.DateDue);
            Assert.Equal("CHF", data.CurrencyCode);
            // The grand total, 250 net plus 16.65 tax.
            Assert.Equal(266.65m, data.Amount);
            Assert.Equal(16.65m, data.AmountTax);
            Assert.Equal("CH9300762011623852957", data.CreditorIban);
            // The 0021 GlobalID is expected as the BIC and the 0128 one as the clearing number; no
            // field is asserted for the 0088 id.
            Assert.Equal("POFICHBEXXX", data.CreditorBic);
            Assert.Equal("9000", data.CreditorClearingNumber);

            // Rows[0] is the first line item in the XML, the one whose note reads Consulting.
            var consulting = data.Rows[0];
            Assert.Equal("SRV", consulting.ProductCode);
            Assert.Equal("SRV-H", consulting.ProductVariantCode);
            Assert.Equal("Consulting", consulting.Text);
            Assert.Equal(4m, consulting.Quantity);
            Assert.Equal("HUR", consulting.UnitCode);
            // 120 is the gross price, 20 the allowance on it and 100 the net price, so 120 − 20 =
            // 100.
            Assert.Equal(120m, consulting.PriceNetBeforeDiscount);
            Assert.Equal(20m, consulting.PriceDiscount);
            Assert.Equal(100m, consulting.PriceNet);
            Assert.Equal(2m, consulting.PriceBasis); // the net price's basis wins over the gross one
            // 4 billed × 20 allowance, as the line's TotalAllowanceChargeAmount also states.
            Assert.Equal(80m, consulting.DiscountAmount);
            Assert.Equal(200m, consulting.AmountNet);
            Assert.Equal(15.40m, consulting.AmountTax);
            Assert.Equal(7.7m, consulting.TaxPercent);
        }

        [Fact]
        public void FacturXLineWithoutTaxAmountGetsItCalculatedAndFallsBackToTheProductCode()
        {
            var book = Parse(FacturX).Rows[1];

            // This line has no CalculatedAmount, so its tax comes from the mocked calculator: 50 ×
            // 2.5 / 100 = 1.25.
            Assert.Equal(1.25m, book.AmountTax);
            // With no IncludedReferencedProduct, the variant code is the product's own
            // SellerAssignedID.
            Assert.Equal("BOOK", book.ProductVariantCode);
            // No BasisQuantity appears on this line, and the basis comes out as 1.
            Assert.Equal(1m, book.PriceBasis);
            // The line has no IncludedNote, and Text stays null rather than empty.
            Assert.Null(book.Text);
        }

        [Fact]
        public void Zugferd1InvoiceTakesTheCurrencyFromTheGrandTotal()
        {
            var data = Parse(Zugferd1);

            Assert.Equal("471102", data.Number);
            Assert.Equal(new DateTime(2013, 3, 5), data.DocumentDate);
            Assert.Equal(new DateTime(2013, 4, 4), data.DateDue);
            // The only currency in this document is the currencyID attribute on its amounts.
            Assert.Equal("EUR", data.CurrencyCode);
            Assert.Equal(235.62m, data.Amount);
            Assert.Equal("GENODEF1M04", data.CreditorBic);
            Assert.Equal("DE08700901001234567890", data.CreditorIban);
            var row = data.Rows.Single();
            Assert.Equal("TB100A4-W", row.ProductVariantCode);
            Assert.Equal("Trennblätter A4", row.Text);
            // BilledQuantity 20.0000 compares equal to 20m, because decimal equality ignores
            // scale.
            Assert.Equal(20m, row.Quantity);
            Assert.Equal(9.90m, row.PriceNet);
            Assert.Equal(37.62m, row.AmountTax);
            // The 1.0 form carries the rate in ApplicablePercent instead of RateApplicablePercent,
            // and 19.00 compares equal to 19.
            Assert.Equal(19m, row.TaxPercent);
        }

        [Fact]
        public void InvoiceTextDeclaredAsUtf16IsRead()
        {
            // Only the declaration changes; the text is already a .NET string, and the umlaut must
            // still come through.
            var data = Parse(Zugferd1.Replace("encoding=\"UTF-8\"", "encoding=\"UTF-16\""));

            Assert.Equal("Trennblätter A4", data.Rows.Single().Text);
        }

        [Fact]
        public void Zugferd1RejectsSellerIdsOfOtherSchemes()
        {
            // With the seller's only GlobalID moved from scheme 0021 to 0088, the parser throws
            // instead of skipping the id.
            var xml = Zugferd1.Replace("schemeID=\"0021\"", "schemeID=\"0088\"");

            Assert.Throws<NotImplementedException>(() => Parse(xml));
        }

        [Fact]
        public void UnknownFormatsAndCurrenciesAreRefused()
        {
            // A UBL Invoice root is refused while the parser is being chosen, with the translation
            // key Iso20022ParseFail.
            var unknownFormat = Assert.Throws<LocalizableException>(() => new ZugferdParserFactory().GetZugferdParser("<Invoice xmlns=\"urn:oasis:names:specification:ubl:schema:xsd:Invoice-2\" />"));
            Assert.Equal("Iso20022ParseFail", unknownFormat.LocalizableMessage.TranslationKey);

            // USD is not set up in the currency mock, so the parse ends in the wrong-currency key.
            var unknownCurrency = Assert.Throws<LocalizableException>(() => Parse(FacturX.Replace(">CHF</ram:InvoiceCurrencyCode>", ">USD</ram:InvoiceCurrencyCode>")));
            Assert.Equal("EBillingInvoiceParseWrongCurrency", unknownCurrency.LocalizableMessage.TranslationKey);

            // Format 203 with a twelve-digit timestamp, in place of format 102's eight digits, is
            // not read and throws NotImplementedException.
            var otherDateFormat = FacturX.Replace("format=\"102\">20261201", "format=\"203\">202612011200");
            Assert.Throws<NotImplementedException>(() => Parse(otherDateFormat));
        }
    }
}
