using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Nortavex.Business.Finance.Messages.Iso20022
{
    /// <summary>
    /// Reads a pain.002 report: the message it answers (OrgnlGrpInfAndSts/OrgnlMsgId), the status
    /// of the whole order and one row per transaction status (TxInfAndSts), keyed by the
    /// transaction's end-to-end id. Elements are matched by local name, so every version and
    /// namespace spelling reads alike.
    /// </summary>
    public class PaymentStatusReportParser : IPaymentStatusReportParser
    {
        public PaymentStatusReportData ParsePaymentStatusReport(string content)
        {
            var root = XDocument.Parse(content).Root;
            var groupInfo = Child(root.Elements().FirstOrDefault(), "OrgnlGrpInfAndSts");
            if (groupInfo == null)
            {
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }

            var result = new PaymentStatusReportData
            {
                OriginalMessageId = Value(groupInfo, "OrgnlMsgId"),
                StatusReason = GetStatusReason(groupInfo),
            };

            foreach (var paymentInfo in Children(root.Elements().First(), "OrgnlPmtInfAndSts"))
            {
                string paymentStatus = Value(paymentInfo, "PmtInfSts");
                foreach (var transaction in Children(paymentInfo, "TxInfAndSts"))
                {
                    // A transaction without its own status has the status of its payment.
                    string status = Value(transaction, "TxSts") ?? paymentStatus ?? Value(groupInfo, "GrpSts");
                    result.Rows.Add(new PaymentStatusReportDataRow
                    {
                        Id = Value(transaction, "OrgnlEndToEndId"),
                        Status = ToStatus(status),
                        StatusReason = GetStatusReason(transaction),
                    });
                }
            }

            string groupStatus = Value(groupInfo, "GrpSts");
            if (groupStatus != null)
            {
                result.Status = ToStatus(groupStatus);
            }
            else
            {
                // Without a group status the order's status follows from its transactions: all
                // rejected is a rejection, some rejected a partial acceptance.
                int rejected = result.Rows.Count(x => x.Status == PaymentStatusReportType.RJCT);
                result.Status = rejected == 0 ? PaymentStatusReportType.ACCP
                    : rejected == result.Rows.Count ? PaymentStatusReportType.RJCT
                    : PaymentStatusReportType.PART;
            }

            return result;
        }

        /// <summary>
        /// RJCT and PART stand as they are, ACWC (accepted with change) is an acceptance with
        /// warnings, and every other code (ACCP, ACSC, ACSP, ACTC, RCVD, PDNG...) is an acceptance.
        /// </summary>
        private static PaymentStatusReportType ToStatus(string code)
        {
            switch ((code ?? string.Empty).Trim().ToUpperInvariant())
            {
                case "RJCT": return PaymentStatusReportType.RJCT;
                case "PART": return PaymentStatusReportType.PART;
                case "ACWC": return PaymentStatusReportType.AWIE;
                default: return PaymentStatusReportType.ACCP;
            }
        }

        /// <summary>
        /// The additional information of the status reasons, or their reason codes where no text
        /// is given; null when the element states no reason.
        /// </summary>
        private static string GetStatusReason(XElement element)
        {
            var parts = new List<string>();
            foreach (var reasonInfo in Children(element, "StsRsnInf"))
            {
                var texts = Children(reasonInfo, "AddtlInf").Select(x => x.Value.Trim()).Where(x => x.Length > 0).ToList();
                if (texts.Count > 0)
                {
                    parts.Add(string.Join(" ", texts));
                }
                else
                {
                    var code = Child(Child(reasonInfo, "Rsn"), "Cd") ?? Child(Child(reasonInfo, "Rsn"), "Prtry");
                    if (code != null)
                    {
                        parts.Add(code.Value.Trim());
                    }
                }
            }
            return parts.Count == 0 ? null : string.Join("; ", parts);
        }

        private static IEnumerable<XElement> Children(XElement element, string localName)
        {
            return element == null ? Enumerable.Empty<XElement>() : element.Elements().Where(x => x.Name.LocalName == localName);
        }

        private static XElement Child(XElement element, string localName)
        {
            return Children(element, localName).FirstOrDefault();
        }

        private static string Value(XElement element, string localName)
        {
            return Child(element, localName)?.Value.Trim();
        }
    }
}
