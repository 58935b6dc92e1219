namespace Nortavex.Business.Finance.Messages.Iso20022
{
    /// <summary>
    /// Reads a payment status report (ISO 20022 pain.002) that a bank returns for a payment order.
    /// </summary>
    public interface IPaymentStatusReportParser
    {
        PaymentStatusReportData ParsePaymentStatusReport(string content);
    }
}
