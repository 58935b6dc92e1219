/*
 * Pairs one forecast quantity change with its date and the document that causes it.
 */
namespace Nortavex.Business.Warehouse.Planning
{
    public class WarehouseQuantityChange
    {
        public System.DateTime Date { get; set; }

        public Nortavex.ObjectModel.ItemUniqueId SourceDocumentUniqueId { get; set; }

        public WarehouseQuantity WarehouseQuantity { get; set; }
    }
}
