/*
 * Source document for contract invoicing: exposes its invoicing period and sets the next one
 * within a DB script.
 */
namespace Nortavex.Business.Sales.Contracts
{
   using OblaTec.BW2Browser.Database;

   public interface IContractToInvoiceSourceDocument
   {
      void SetNextInvoicingPeriod(DBScript dbs);

      ContractInvoicingPeriod InvoicingPeriod { get; }
   }
}
