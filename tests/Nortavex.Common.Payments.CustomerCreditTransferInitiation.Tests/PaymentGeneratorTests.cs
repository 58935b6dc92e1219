/*
 * Generates ISO 20022 pain.001.001.09 credit-transfer XML from payment messages and reads it back
 * with LINQ to XML. Text walks a chain of child elements in the pain namespace and yields null as
 * soon as one is missing. The debit advice type decides grouping: collective types put all
 * payments into one batch-booked payment instruction, and single types give each payment its own.
 * Validation runs before any XML is written and throws every error together.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Xunit;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Tests
{
    public class PaymentGeneratorTests
    {
        private static readonly XNamespace Pain = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09";

        /// <summary>
        /// The generator and its validator share one data provider, so both see the same settings.
        /// </summary>
        private static PaymentGenerator Generator(DebitAdviceType debitAdviceType)
        {
            var dataProvider = new DefaultPaymentGenerationDataProvider();
            return new PaymentGenerator(debitAdviceType, dataProvider, new PaymentValidator(dataProvider, new IbanValidator()));
        }

        private static string Text(XElement element, params string[] path)
        {
            foreach (var name in path)
            {
                // The null-conditional keeps the walk going once an element is absent, so a
                // missing path gives null rather than an exception.
                element = element?.Element(Pain + name);
            }

            return element?.Value;
        }

        [Fact]
        public void TwoPaymentsMakeOneCollectiveInstructionThatReadsBack()
        {
            // A SEPA payment and a domestic payment with a structured creditor reference go into
            // one message.
            var xml = Generator(DebitAdviceType.CollectiveAdviceDetails)
                .GenerateXmlData(Payments.Message(Payments.Sepa(), Payments.DomesticScor()));

            Assert.StartsWith("<?xml version=\"1.0\" encoding=\"UTF-8\"?>", xml);
            var root = XDocument.Parse(xml).Root;
            Assert.Equal(Pain + "Document", root.Name);

            var header = root.Element(Pain + "CstmrCdtTrfInitn").Element(Pain + "GrpHdr");
            Assert.Equal("26-12-14 120000 UBS EUR 1218", Text(header, "MsgId"));
            Assert.Equal("2", Text(header, "NbOfTxs"));
            // The control sum adds the two amounts: 1234.50 + 99.95 = 1334.45.
            Assert.Equal("1334.45", Text(header, "CtrlSum"));
            Assert.Equal("Muster AG", Text(header, "InitgPty", "Nm"));

            var instruction = root.Element(Pain + "CstmrCdtTrfInitn").Elements(Pain + "PmtInf").Single();
            // Collective advice with details gives one batch-booked instruction holding both
            // transactions, with account type "CWD".
            Assert.Equal("TRF", Text(instruction, "PmtMtd"));
            Assert.Equal("true", Text(instruction, "BtchBookg"));
            Assert.Equal("2", Text(instruction, "NbOfTxs"));
            Assert.Equal("2026-12-18", Text(instruction, "ReqdExctnDt", "Dt"));
            Assert.Equal("CH9300762011623852957", Text(instruction, "DbtrAcct", "Id", "IBAN"));
            Assert.Equal("CWD", Text(instruction, "DbtrAcct", "Tp", "Prtry"));
            Assert.Equal("UBSWCHZH80A", Text(instruction, "DbtrAgt", "FinInstnId", "BICFI"));
            // The two payments differ in charge bearer and service level, so each transaction
            // carries its own.
            Assert.Null(instruction.Element(Pain + "ChrgBr"));
            Assert.Null(instruction.Element(Pain + "PmtTpInf"));

            var transactions = instruction.Elements(Pain + "CdtTrfTxInf").ToList();
            Assert.Equal(2, transactions.Count);

            var sepa = transactions[0];
            // The end-to-end id converts back to document id 1001, which lets a bank return be
            // matched to its document.
            Assert.True(IdConversionHelper.SwiftStringToDocumentId(Text(sepa, "PmtId", "EndToEndId"), out var sepaId));
            Assert.Equal(1001, sepaId);
            Assert.Equal("SEPA", Text(sepa, "PmtTpInf", "SvcLvl", "Cd"));
            // Amounts are written with two decimals and the currency as the Ccy attribute.
            Assert.Equal("1234.50", Text(sepa, "Amt", "InstdAmt"));
            Assert.Equal("EUR", sepa.Element(Pain + "Amt").Element(Pain + "InstdAmt").Attribute("Ccy").Value);
            Assert.Equal("SLEV", Text(sepa, "ChrgBr"));
            Assert.Equal("COBADEFFXXX", Text(sepa, "CdtrAgt", "FinInstnId", "BICFI"));
            Assert.Equal("Hans Gläubiger", Text(sepa, "Cdtr", "Nm"));
            // The SEPA creditor's address goes out as unstructured address lines, one per line.
            Assert.Equal(new[] { "Hauptstrasse 1", "10115 Berlin" },
                sepa.Element(Pain + "Cdtr").Element(Pain + "PstlAdr").Elements(Pain + "AdrLine").Select(e => e.Value));
            Assert.Equal("DE89370400440532013000", Text(sepa, "CdtrAcct", "Id", "IBAN"));
            Assert.Equal("Rechnung 4711", Text(sepa, "RmtInf", "Ustrd"));

            var domestic = transactions[1];
            // The domestic payment carries an instruction id but no payment type, and its bank is
            // named by a clearing member id rather than a BIC.
            Assert.Equal("00000010021", Text(domestic, "PmtId", "InstrId"));
            Assert.Null(domestic.Element(Pain + "PmtTpInf"));
            Assert.Equal("99.95", Text(domestic, "Amt", "InstdAmt"));
            Assert.Null(domestic.Element(Pain + "ChrgBr"));
            Assert.Equal("4835", Text(domestic, "CdtrAgt", "FinInstnId", "ClrSysMmbId", "MmbId"));
            Assert.Equal("CHBCC", Text(domestic, "CdtrAgt", "FinInstnId", "ClrSysMmbId", "ClrSysId", "Cd"));
            // The domestic creditor's address is structured, so the town has its own element.
            Assert.Equal("Zürich", Text(domestic, "Cdtr", "PstlAdr", "TwnNm"));
            Assert.Equal("CH5604835012345678009", Text(domestic, "CdtrAcct", "Id", "IBAN"));
            // A creditor reference of scheme SCOR is flagged with issuer ISO in the structured
            // remittance.
            Assert.Equal("SCOR", Text(domestic, "RmtInf", "Strd", "CdtrRefInf", "Tp", "CdOrPrtry", "Cd"));
            Assert.Equal("ISO", Text(domestic, "RmtInf", "Strd", "CdtrRefInf", "Tp", "Issr"));
            Assert.Equal("RF18539007547034", Text(domestic, "RmtInf", "Strd", "CdtrRefInf", "Ref"));
        }

        [Fact]
        public void SinglePaymentsGetOneInstructionEachAndQrPaymentsAQrReference()
        {
            // SingleNoAdvice gives each QR payment its own instruction, each not batch-booked and
            // with account type "NOA".
            var xml = Generator(DebitAdviceType.SingleNoAdvice)
                .GenerateXmlData(Payments.Message(Payments.DomesticQr(), Payments.DomesticQr()));

            var instructions = XDocument.Parse(xml).Root.Element(Pain + "CstmrCdtTrfInitn").Elements(Pain + "PmtInf").ToList();
            Assert.Equal(2, instructions.Count);
            Assert.All(instructions, instruction =>
            {
                Assert.Equal("false", Text(instruction, "BtchBookg"));
                Assert.Equal("NOA", Text(instruction, "DbtrAcct", "Tp", "Prtry"));
                var transaction = instruction.Elements(Pain + "CdtTrfTxInf").Single();
                Assert.Equal("50.00", Text(transaction, "Amt", "InstdAmt"));
                // QR payments carry no creditor agent.
                Assert.Null(transaction.Element(Pain + "CdtrAgt"));
                // A QR reference is marked with the proprietary code QRR, has no issuer, and
                // carries the 27-digit reference.
                Assert.Equal("QRR", Text(transaction, "RmtInf", "Strd", "CdtrRefInf", "Tp", "CdOrPrtry", "Prtry"));
                Assert.Null(transaction.Element(Pain + "RmtInf").Element(Pain + "Strd").Element(Pain + "CdtrRefInf").Element(Pain + "Tp").Element(Pain + "Issr"));
                Assert.Equal("210000000003139471430009017", Text(transaction, "RmtInf", "Strd", "CdtrRefInf", "Ref"));
            });
        }

        [Fact]
        public void InvalidPaymentThrowsAllValidationErrorsAndWritesNothing()
        {
            var payment = Payments.Sepa();
            // Two faults are seeded: CHF on a SEPA payment, and an IBAN whose last digit breaks
            // its check digits.
            payment.CurrencyCode = "CHF";
            payment.Creditor.Iban = "DE89370400440532013001";

            var error = Assert.Throws<AggregateException>(() =>
                Generator(DebitAdviceType.CollectiveNoAdvice).GenerateXmlData(Payments.Message(payment)));

            // Both faults come back together in one AggregateException, an IbanException and a
            // SEPA currency error, and no XML string is returned.
            Assert.Equal(2, error.InnerExceptions.Count);
            Assert.Contains(error.InnerExceptions, e => e is IbanException);
            Assert.Contains(error.InnerExceptions, e => e.Message.Contains("SEPA do not support CHF"));
        }
    }
}
