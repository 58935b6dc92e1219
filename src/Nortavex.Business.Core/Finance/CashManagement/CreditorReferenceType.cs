namespace Nortavex.Business.Finance.CashManagement
{
    /// <summary>
    /// Stored in database as FIBU_CAEN_CreditorReferenceTypeId, do not change values!
    /// </summary>
    public enum CreditorReferenceType : byte
    {
        /// <summary>
        /// Stored in the database, so the numbers must stay the same.
        /// </summary>
        Unknown = 0,
        Isr = 1,
        Qr = 2,
        Scor = 3
    }
}
