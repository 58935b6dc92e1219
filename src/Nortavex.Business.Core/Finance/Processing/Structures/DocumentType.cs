namespace Nortavex.Business.Finance.Processing.Structures
{
    public enum DocumentType : byte
    {
        /// <summary>
        /// Starts at 1, so 0 is not a valid document type.
        /// </summary>
        CreditorDocument = 1,
        DebtorDocument = 2,

        // Names under which callers know the same document kinds.
        Purchase = CreditorDocument,
        Sales = DebtorDocument,
    }
}
