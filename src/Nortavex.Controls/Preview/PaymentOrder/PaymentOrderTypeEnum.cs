namespace Nortavex.Controls.Preview.PaymentOrder
{
    /// <summary>
    /// Creditor is 0, so it is the default value of an unset field.
    /// </summary>
    public enum PaymentOrderTypeEnum
    {
        /// <summary>
        /// Кредитовый
        /// </summary>
        Creditor = 0,
        /// <summary>
        /// Дебетовый
        /// </summary>
        Debtor = 1
    }
}
