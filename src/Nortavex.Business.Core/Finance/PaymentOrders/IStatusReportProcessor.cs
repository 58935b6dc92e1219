/*
 * Takes PaymentStatusReportData and returns a StatusReportProcessingResult for it.
 */
using Nortavex.Business.Finance.Messages;

namespace Nortavex.Business.Finance.PaymentOrders
{
    // ReSharper disable once InconsistentNaming
    public interface IStatusReportProcessor
    {
        StatusReportProcessingResult ProcessMessage(PaymentStatusReportData data);
    }
}
