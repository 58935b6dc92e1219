namespace Nortavex.Business.Finance.CashManagement
{
    /// <summary>
    /// This enum is saved in database. You can only add or remove the members. Do not change the
    /// int values of enum members because this will corrupt database.
    /// </summary>
    public enum BankTransactionType : byte
    {
        /// <summary>
        /// Credit is 1, so 0 is not a valid type; Debit takes 2.
        /// </summary>
        Credit = 1,
        Debit
    }
}
