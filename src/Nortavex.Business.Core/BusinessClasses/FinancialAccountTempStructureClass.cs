namespace Nortavex.Business.BusinessClasses
{
    /// <summary>
    /// The financial account balance structure (account balance tables as
    /// Finance.GeneralLedger.AccountBalanceReportHelper fills them).
    /// </summary>
    public static class FinancialAccountTempStructureClass
    {
        /// <summary>
        /// Column names.
        /// </summary>
        public static class PropertyNames
        {
            public const string FinancialAccountStructure_FinancialAccount_ID = "FinancialAccountStructure_FinancialAccount_ID";
            public const string FinancialAccount_Currency_ID = "FinancialAccount_Currency_ID";
            public const string FinancialAccount_Saldo = "FinancialAccount_Saldo";
            public const string Balance_Total_Saldo = "Balance_Total_Saldo";
            public const string Report_Type = "Report_Type";
        }
    }
}
