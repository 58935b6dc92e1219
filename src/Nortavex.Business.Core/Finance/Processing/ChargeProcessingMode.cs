namespace Nortavex.Business.Finance.Processing
{
    public enum ChargeProcessingMode
    {
        /// <summary>
        /// Chooses between booking charges collectively and booking them per transaction.
        /// </summary>
        CollectiveTransaction,
        SingleTransation,

        /// <summary>
        /// Charges are not booked: the statement import skips charge lines.
        /// </summary>
        None
    }
}
