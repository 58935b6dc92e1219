using System;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    /// <summary>
    /// One sales document line for a support request: whether it is delivered and the warehouses
    /// it could come from (0 where there is none).
    /// </summary>
    public class SupportRequestSourceDocumentItemData
    {
        public bool RequiresDelivery { get; set; }
        public Int64 ItemWarehouseId { get; set; }
        public Int64 SupplierDefaultWarehouseId { get; set; }
        public Int64 ProductVariantDefaultWarehouseId { get; set; }
    }
}
