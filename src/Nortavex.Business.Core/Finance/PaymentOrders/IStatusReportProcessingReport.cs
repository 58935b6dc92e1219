/*
 * Renders a status report processing result as text for a given language number.
 */
namespace Nortavex.Business.Finance.PaymentOrders
{
    // ReSharper disable once InconsistentNaming
    public interface IStatusReportProcessingReport
    {
        string GetText(StatusReportProcessingResult processingResult, int languageNumber);
    }
}
