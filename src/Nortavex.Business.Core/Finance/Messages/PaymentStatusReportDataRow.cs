namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// One transaction of a payment status report: the id it was sent with, and its status.
    /// </summary>
    public class PaymentStatusReportDataRow
    {
        public string Id { get; set; }
        public PaymentStatusReportType Status { get; set; }
        public string StatusReason { get; set; }
    }
}
