/*
 * Holds one variant's reorder-point disposition: the company, site and warehouse it applies to,
 * the stock level that triggers an order, the lot size and the minimum order quantity.
 */
namespace Nortavex.Business.Warehouse.Planning
{
    public class ReorderPointParameters
    {
        public long Id { get; set; }

        public long ProductId { get; set; }

        public long ProductVariantId { get; set; }

        public long CompanyId { get; set; }

        public long CompanySiteId { get; set; }

        public long WarehouseId { get; set; }

        public decimal ReorderPoint { get; set; }

        public decimal OrderQuantity { get; set; }

        public decimal OrderQuantityMin { get; set; }
    }
}
