/*
 * Loads PurchaseOrderSourceDocumentData for one sales document, limited to the given item ids.
 */
namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
	using System.Collections.Generic;

	public interface IPurchaseOrderSourceDocumentLoader
	{
		PurchaseOrderSourceDocumentData Load(long salesDocumentId, IEnumerable<long> salesDocumentItemIds);
	}
}
