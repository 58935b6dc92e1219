using System;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    /// <summary>
    /// Settings for converting a sales document into a purchase order: the supplier, the
    /// warehouse when delivery is needed, the project and the delivery address.
    /// </summary>
    public class PurchaseOrderConversionParameters
    {
        public Int64 SupplierId { get; set; }
        public Int64 WarehouseId { get; set; }
        public bool RequiresDelivery { get; set; }
        public Int64 ProjectId { get; set; }
        public Int64 DeliveryAddressId { get; set; }
        public string DeliveryAddress { get; set; }

        /// <summary>
        /// A supplier is chosen, and a warehouse too where the goods are to be delivered.
        /// </summary>
        public bool SupplierAndWarehouseDefined
        {
            get { return SupplierId != 0 && (!RequiresDelivery || WarehouseId != 0); }
        }
    }
}
