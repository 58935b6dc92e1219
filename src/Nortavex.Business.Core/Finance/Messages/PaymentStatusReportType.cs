namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// Status of a payment order, or of one of its lines, in a payment status report. The ISO
    /// codes and the readable names stand for the same values.
    /// </summary>
    public enum PaymentStatusReportType
    {
        ACCP,
        AWIE,
        PART,
        RJCT,

        Accepted = ACCP,
        Warning = AWIE,
        Partial = PART,
    }
}
