/*
 * Creates a purchase order from a sales document using quantities keyed by long ids, returning its
 * ItemUniqueId.
 */
using Nortavex.ObjectModel;
using System.Collections.Generic;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    public interface IPurchaseOrderGenerator
    {
	    ItemUniqueId CreatePurchaseOrder(long salesDocumentId, Dictionary<long, decimal> quantities);
    }
}
