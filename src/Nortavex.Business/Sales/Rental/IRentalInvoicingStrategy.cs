/*
 * Supplies rental invoicing items as read-only lists, for a full invoice or for a partial one.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Sales.Rental
{
   public interface IRentalInvoicingStrategy
   {
      IReadOnlyList<RentalInvoicingItem> GetInvoiceItems();

      IReadOnlyList<RentalInvoicingItem> GetPartialInvoiceItems();
   }
}
