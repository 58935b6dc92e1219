/*
 * Kind of contract debtor document: invoice or credit note.
 */
namespace Nortavex.Business.Sales.Contracts
{
   using OblaTec.BusinessSuite.Sales;
   using OblaTec.BW2Browser.Database;

   public enum ContractDebtorDocumentType
   {
      Invoice,
      
      CreditNote
   }
}
