using System.Collections.Generic;

namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// A payment status report: the message it answers, the status of the whole order and the
    /// status of its transactions.
    /// </summary>
    public class PaymentStatusReportData
    {
        public PaymentStatusReportData()
        {
            Rows = new List<PaymentStatusReportDataRow>();
        }

        public string OriginalMessageId { get; set; }
        public PaymentStatusReportType Status { get; set; }
        public string StatusReason { get; set; }
        public List<PaymentStatusReportDataRow> Rows { get; }
    }
}
