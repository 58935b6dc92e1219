/*
 * Builds minimal pain.002 status reports as XML strings and parses them through the factory. It
 * checks the original message id, the order status, and one row per transaction with its status
 * and reason text. Report wraps an optional group status and the transaction fragments, and Tx
 * builds one transaction. A camt message must be refused with a localizable error.
 */
using System.Linq;
using Nortavex.Business.Finance.Messages;
using Nortavex.Business.Finance.Messages.Iso20022;
using Xunit;

namespace Nortavex.Business.Core.Tests
{
    public class PaymentStatusReportParserTests
    {
        private static PaymentStatusReportData Parse(string xml)
        {
            IPaymentStatusReportParserFactory factory = new PaymentStatusReportParserFactory();
            // The same XML string is passed to both calls, so the factory picks the parser from
            // the message itself before it is parsed.
            return factory.GetPaymentStatusReportParser(xml).ParsePaymentStatusReport(xml);
        }

        /// <summary>
        /// An empty groupStatus leaves out GrpSts altogether. The transactions are concatenated in
        /// order into a single payment information block.
        /// </summary>
        private static string Report(string groupStatus, params string[] transactions) =>
            @"<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:pain.002.001.10""><CstmrPmtStsRpt>
  <GrpHdr><MsgId>STS-1</MsgId></GrpHdr>
  <OrgnlGrpInfAndSts><OrgnlMsgId>24-05-06_120000_CHF_0507</OrgnlMsgId><OrgnlMsgNmId>pain.001.001.09</OrgnlMsgNmId>" + groupStatus + @"</OrgnlGrpInfAndSts>
  <OrgnlPmtInfAndSts><OrgnlPmtInfId>PMT-1</OrgnlPmtInfId>" + string.Concat(transactions) + @"</OrgnlPmtInfAndSts>
</CstmrPmtStsRpt></Document>";

        /// <summary>
        /// reason is raw XML placed after TxSts; the empty default adds no reason element.
        /// </summary>
        private static string Tx(string endToEndId, string status, string reason = "") =>
            "<TxInfAndSts><OrgnlEndToEndId>" + endToEndId + "</OrgnlEndToEndId><TxSts>" + status + "</TxSts>" + reason + "</TxInfAndSts>";

        [Fact]
        public void ReadsOrderStatusAndOneRowPerTransaction()
        {
            var report = Parse(Report("<GrpSts>PART</GrpSts>",
                Tx("A1", "RJCT", "<StsRsnInf><Rsn><Cd>AC01</Cd></Rsn><AddtlInf>Account number</AddtlInf><AddtlInf>is invalid</AddtlInf></StsRsnInf>"),
                Tx("A2", "ACWC"),
                Tx("A3", "ACSC")));

            Assert.Equal("24-05-06_120000_CHF_0507", report.OriginalMessageId);
            Assert.Equal(PaymentStatusReportType.PART, report.Status);
            Assert.Equal(new[] { "A1", "A2", "A3" }, report.Rows.Select(x => x.Id));
            Assert.Equal(PaymentStatusReportType.RJCT, report.Rows[0].Status);
            // Row statuses are mapped, not copied: ACWC is read as AWIE and ACSC as ACCP.
            Assert.Equal(PaymentStatusReportType.AWIE, report.Rows[1].Status);
            Assert.Equal(PaymentStatusReportType.ACCP, report.Rows[2].Status);
            // The two AddtlInf texts are joined with one space, and the AC01 code does not appear
            // in the text.
            Assert.Equal("Account number is invalid", report.Rows[0].StatusReason);
            // A transaction without StsRsnInf gets a null reason, not an empty string.
            Assert.Null(report.Rows[2].StatusReason);
        }

        [Fact]
        public void DerivesOrderStatusFromTransactionsWhenTheGroupHasNone()
        {
            // With no GrpSts, two rejected transactions give RJCT, while a rejected one beside an
            // accepted one gives PART.
            Assert.Equal(PaymentStatusReportType.RJCT, Parse(Report("", Tx("A1", "RJCT"), Tx("A2", "RJCT"))).Status);
            Assert.Equal(PaymentStatusReportType.PART, Parse(Report("", Tx("A1", "RJCT"), Tx("A2", "ACCP"))).Status);
        }

        [Fact]
        public void RefusesOtherMessages()
        {
            // A camt.053 namespace is not a status report, so the factory fails with the
            // Iso20022ParseFail key.
            var ex = Assert.Throws<LocalizableException>(() => Parse(@"<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.053.001.04""/>"));
            Assert.Equal("Iso20022ParseFail", ex.LocalizableMessage.TranslationKey);
        }
    }
}
