namespace Nortavex.Business.BusinessClasses
{
    /// <summary>
    /// Financial document items (column names of their query results).
    /// </summary>
    public static class FinancialDocumentItemFacClass
    {
        /// <summary>
        /// Column names.
        /// </summary>
        public static class PropertyNames
        {
            public const string FinancialDocumentItem_Currency_ID = "FinancialDocumentItem_Currency_ID";
        }
    }
}
