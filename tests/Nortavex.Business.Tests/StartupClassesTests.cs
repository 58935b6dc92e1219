/*
 * Tests three services directly, with no portal. PaymentIso20022Generator turns a payment
 * instruction document into ISO 20022 pain.001 XML, PreviewRemarksConverter flattens HTML remarks,
 * and SalutationService runs through a subclass that stubs its standard text lookup. Line fills
 * the fields all payment lines share, and the payment test adds what each method needs. The
 * generated XML is read back with Text.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using Nortavex.Business.Common;
using Nortavex.Business.Finance.Messages;
using Nortavex.ObjectModel;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// The payment generator, remarks converter and salutation service that 006's Startup registers.
    /// </summary>
    public class StartupClassesTests
    {
        /// <summary>
        /// Every element of the generated XML is expected in this namespace, and Text prefixes each
        /// step's name with it.
        /// </summary>
        private static readonly XNamespace Pain = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09";

        /// <summary>
        /// Follows the child names one level at a time and returns the last element's text. Through
        /// the null-conditional a missing step yields null instead of throwing; for example,
        /// Text(x, "A", "B") is null when x has no A child.
        /// </summary>
        private static string Text(XElement element, params string[] path)
        {
            foreach (var name in path)
            {
                element = element?.Element(Pain + name);
            }

            return element?.Value;
        }

        private static PaymentInstructionLine Line(PaymentInstructionDocument document, PaymentMethodType method, decimal amount)
        {
            var line = document.CreateLine();
            line.DocumentId = document.Lines.Count;
            line.PaymentMethod = method;
            line.PaymentAmount = amount;
            line.CurrencyCode = "EUR";
            line.ProcessingDate = new DateTime(2026, 12, 18);
            line.DebtorBankAccountId = 7;
            line.DebtorLastName = "Muster AG";
            line.DebtorCountry = "CH";
            line.DebtorIban = "CH9300762011623852957";
            line.DebtorBic = "UBSWCHZH80A";
            line.CreditorLastName = "Creditor " + document.Lines.Count;
            // SLEV is the default; the foreign-IBAN line below overrides it with BEN.
            line.PaymentChargingRule = PaymentChargingRuleType.SLEV;
            return line;
        }

        [Fact]
        public void PaymentInstructionBecomesCollectivePain001ThroughPaymentGenerator()
        {
            var document = new PaymentInstructionDocument { MessageUniqueId = "261214120000UBSEUR1218" };
            var sepa = Line(document, PaymentMethodType.Sepa, 100.50m);
            sepa.CreditorCountry = "DE";
            sepa.CreditorIban = "DE89370400440532013000";
            sepa.CreditorBankIdentifierCode = "COBADEFFXXX";
            var qr = Line(document, PaymentMethodType.SwissPaymentSlip, 20m);
            qr.CreditorCountry = "CH";
            qr.CreditorCity = "Biel";
            qr.CreditorIban = "CH4431999123000889012";
            qr.CreditorEsrReferenceNumber = "210000000003139471430009017";
            var swift = Line(document, PaymentMethodType.ForeignIban, 5m);
            swift.CreditorCountry = "US";
            swift.CreditorBankAccountNumber = "123456789";
            swift.CreditorBic = "CHASUS33";
            swift.PaymentChargingRule = PaymentChargingRuleType.BEN;

            var generator = new PaymentIso20022Generator();
            // With batch booking on, the single payment information block is expected to carry
            // BtchBookg true.
            generator.SetBatchBooking(true);
            var result = generator.GenerateXml(document);

            // Three lines, and their sum 100.50 + 20 + 5 gives 125.50.
            Assert.Equal(3, result.NumberOfPayments);
            Assert.Equal(125.50m, result.TotalAmount);
            // Single: all three lines, though their methods differ, are expected in one PmtInf
            // block.
            var instruction = XDocument.Parse(result.Xml).Root.Element(Pain + "CstmrCdtTrfInitn").Elements(Pain + "PmtInf").Single();
            Assert.Equal("true", Text(instruction, "BtchBookg"));
            Assert.Equal("CWD", Text(instruction, "DbtrAcct", "Tp", "Prtry"));
            var transactions = instruction.Elements(Pain + "CdtTrfTxInf").ToList();
            // SEPA with the bank's BIC, the QR-IBAN slip with its QR reference and no agent, the
            // foreign IBAN by SWIFT with the debtor bearing the charges (BEN, the data provider's
            // code for the rule paid by debtor).
            Assert.Equal("SEPA", Text(transactions[0], "PmtTpInf", "SvcLvl", "Cd"));
            Assert.Equal("COBADEFFXXX", Text(transactions[0], "CdtrAgt", "FinInstnId", "BICFI"));
            Assert.Equal("QRR", Text(transactions[1], "RmtInf", "Strd", "CdtrRefInf", "Tp", "CdOrPrtry", "Prtry"));
            Assert.Null(transactions[1].Element(Pain + "CdtrAgt"));
            Assert.Equal("DEBT", Text(transactions[2], "ChrgBr"));
            Assert.Equal("123456789", Text(transactions[2], "CdtrAcct", "Id", "Othr", "Id"));
        }

        [Fact]
        public void PreviewRemarksArePlainTextOnOneLineCutToMaxLength()
        {
            var converter = new PreviewRemarksConverter();
            const string html = "<p>Call back <b>Monday</b></p><p>about   the offer</p>";

            // Tags are dropped, the paragraph break becomes a space and the run of spaces
            // collapses to one.
            Assert.Equal("Call back Monday about the offer", converter.Convert(html));
            // With a maximum of 10 the result is 7 characters plus "...", 10 in all.
            Assert.Equal("Call ba...", converter.Convert(html, 10));
            // Text within the limit comes back unchanged, and null gives an empty string.
            Assert.Equal("short", converter.Convert("short", 10));
            Assert.Equal(string.Empty, converter.Convert(null, 10));
        }

        /// <summary>
        /// Passes null for both base dependencies and overrides the standard text lookup, so the
        /// tests need no data. Only "Herr" maps to a longer text; any other salutation comes back
        /// unchanged.
        /// </summary>
        private class Salutations : SalutationService
        {
            public Salutations() : base(null, null)
            {
            }

            protected override string GetStandardSalutationText(ItemUniqueId uniqueId, string salutation, int languageNumber)
            {
                return salutation == "Herr" ? "Sehr geehrter Herr" : salutation;
            }
        }

        [Fact]
        public void SalutationIsTheItemsOwnOrBuiltFromStandardSalutationTitleAndLastName()
        {
            var service = new Salutations();
            var source = new SalutationSourceData { Salutation = "Herr", Title = "Dr.", FirstName = "Hans", LastName = "Muster" };
            var id = new ItemUniqueId(5, 1);

            // Joins the standard text, the title and the last name with spaces; the first name is
            // left out.
            Assert.Equal("Sehr geehrter Herr Dr. Muster", service.TryBuildSalutation(id, source, SalutationType.Letter, 0));
            source.LetterSalutation = "Lieber Hans";
            // Once LetterSalutation is set, it is returned as it is, even for the Email type.
            Assert.Equal("Lieber Hans", service.TryBuildSalutation(id, source, SalutationType.Email, 0));
            // With no salutation the result is empty rather than the last name alone.
            Assert.Equal(string.Empty, service.TryBuildSalutation(id, new SalutationSourceData { LastName = "Muster" }, SalutationType.Letter, 0));
        }
    }
}
