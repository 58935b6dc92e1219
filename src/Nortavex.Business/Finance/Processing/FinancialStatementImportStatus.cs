/*
 * Import outcome for a financial statement: success, fail or skip.
 */
namespace Nortavex.Business.Finance.Processing
{

   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;

   public enum FinancialStatementImportStatus
   {
      Success,

      Fail,

      Skip
   }
}
