/*
 * Carries one quantity of a product variant at a company, site and warehouse; it holds both summed
 * stock and signed forecast changes.
 */
namespace Nortavex.Business.Warehouse.Planning
{
    public class WarehouseQuantity
    {
        public long CompanyId { get; set; }

        public long CompanySiteId { get; set; }

        public long WarehouseId { get; set; }

        public long ProductId { get; set; }

        public long ProductVariantId { get; set; }

        public decimal Quantity { get; set; }
    }
}
