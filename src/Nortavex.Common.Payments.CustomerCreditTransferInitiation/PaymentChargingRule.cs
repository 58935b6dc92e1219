namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    /// <summary>
    /// Who bears the charges of a payment; None means no rule was chosen.
    /// </summary>
    public enum PaymentChargingRule
    {
        None,
        PaidByDebtor,
        PaidByCreditor,
        BreakDownOfCosts
    }
}
