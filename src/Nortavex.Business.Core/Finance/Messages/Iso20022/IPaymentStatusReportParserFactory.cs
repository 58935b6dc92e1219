namespace Nortavex.Business.Finance.Messages.Iso20022
{
    /// <summary>
    /// Gives the parser that reads the given payment status report.
    /// </summary>
    public interface IPaymentStatusReportParserFactory
    {
        IPaymentStatusReportParser GetPaymentStatusReportParser(string content);
    }
}
