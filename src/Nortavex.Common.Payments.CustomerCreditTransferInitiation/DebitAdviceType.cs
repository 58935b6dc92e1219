namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    /// <summary>
    /// Single or collective booking on the debtor account, and which debit advice the bank sends.
    /// </summary>
    public enum DebitAdviceType
    {
        SingleNoAdvice,
        SingleAdvice,
        CollectiveNoAdvice,
        CollectiveAdviceNoDetails,
        CollectiveAdviceDetails
    }
}
