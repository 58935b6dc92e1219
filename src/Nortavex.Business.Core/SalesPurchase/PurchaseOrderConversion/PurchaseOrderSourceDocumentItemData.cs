using System;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    /// <summary>
    /// One sales document line for a purchase order: whether it is delivered, its main supplier
    /// and the warehouses it could go to (0 where there is none).
    /// </summary>
    public class PurchaseOrderSourceDocumentItemData
    {
        public bool RequiresDelivery { get; set; }
        public Int64 SupplierId { get; set; }
        public Int64 ItemWarehouseId { get; set; }
        public Int64 SupplierDefaultWarehouseId { get; set; }
        public Int64 ProductVariantDefaultWarehouseId { get; set; }
    }
}
