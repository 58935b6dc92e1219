/*
 * Checks a set of contract debtor document updates through a single Assert call.
 */
namespace Nortavex.Business.Sales.Contracts
{
   using System.Collections.Generic;

   public interface IInvoiceValidation
   {
      void Assert(IEnumerable<ContractDebtorDocumentUpdate> affectedInvoices);
   }
}
