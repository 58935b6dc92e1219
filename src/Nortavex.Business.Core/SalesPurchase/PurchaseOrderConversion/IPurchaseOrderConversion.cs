/*
 * Declares conversion of a sales document into a purchase order with quantities keyed by long ids,
 * returning the new item's ItemUniqueId.
 */
using Nortavex.ObjectModel;
using System.Collections.Generic;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    public interface IPurchaseOrderConversion
    {
	    ItemUniqueId ConvertDocument(
		    long salesDocumentId,
		    Dictionary<long, decimal> quantities,
            PurchaseOrderConversionParameters parameters);
    }
}
