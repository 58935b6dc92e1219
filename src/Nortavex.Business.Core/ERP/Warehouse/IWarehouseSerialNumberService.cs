/*
 * Declares checking whether a serial number is available for a warehouse place, a product variant
 * and an inbound date.
 */
using System;

namespace Nortavex.Business.Erp.Warehouse
{
    public interface IWarehouseSerialNumberService
    {
        bool IsSerialNumberAvailableForWarehouse(long warehouseplaceItemId, long productVariantId, DateTime dateIn,
            string warehouseItemSerialNumber);
    }
}
