namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// Who bears the charges of a payment, by the ISO 20022 charge bearer codes: SLEV (following
    /// the service level), OUR (debtor), BEN (creditor), SHA (shared).
    /// </summary>
    public enum PaymentChargingRuleType
    {
        SLEV,
        OUR,
        BEN,
        SHA
    }
}
