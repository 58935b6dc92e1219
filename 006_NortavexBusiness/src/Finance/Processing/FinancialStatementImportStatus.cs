namespace Nortavex.Business.Finance.Processing
{
   using Nortavex.Business.Finance.StatementImport;

   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;
   using OblaTec.BusinessSuite.Financial;
   using Nortavex.Controls.Finance.Statements;

   /// <summary>
   /// Result of importing one financial statement; Skip is separate from Fail.
   /// </summary>
   public enum FinancialStatementImportStatus
   {
      Success,

      Fail,

      Skip
   }
}
