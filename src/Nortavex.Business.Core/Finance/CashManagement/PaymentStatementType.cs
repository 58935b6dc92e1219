namespace Nortavex.Business.Finance.CashManagement
{
    /// <summary>
    /// This enum is saved in database. You can only add or remove the members. Do not change the
    /// int values of enum members because this will corrupt database.
    /// </summary>
    public enum PaymentStatementType : byte
    {
        /// <summary>
        /// The values start at 2 and are stored in the database, so they must not change.
        /// </summary>
        Camt053 = 2,
        Camt054 = 3
    }
}
