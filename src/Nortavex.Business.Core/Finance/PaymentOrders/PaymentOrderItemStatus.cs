namespace Nortavex.Business.Finance.PaymentOrders
{
    // ReSharper disable once InconsistentNaming
    public enum PaymentOrderItemStatus
    {
        /// <summary>
        /// Failed is 0, the default value; the values are explicit and should stay stable.
        /// </summary>
        Failed = 0,
        Processing = 1,
        Successful = 2,
        FailedAndConfirmed = 3,
        SuccessfulAndConfirmed = 4,

        // A confirmed item, as the payment order checks name it: paid and confirmed.
        Confirmed = SuccessfulAndConfirmed
    }
}
