/*
 * Warehouse planning data access: loads reorder point parameters and creates a demand item for
 * given parameters and a quantity. It also loads current quantities and forecasted quantity
 * changes through a repository filter.
 */
namespace Nortavex.Business.Warehouse.Planning
{
   using System.Collections.Generic;
   using OblaTec.BW2Browser.Database;
   using Nortavex.ObjectModel;

   public interface IWarehouseRepository
   {
      IEnumerable<ReorderPointParameters> LoadReorderPointParameters();

      ItemUniqueId CreateDemandItem(ReorderPointParameters reorderPointParameters, decimal quantity);

      IEnumerable<WarehouseQuantity> LoadQuantities(RepositoryFilter reorderPointParameters);

      IEnumerable<WarehouseQuantityChange> LoadForecastedQuantityChanges(RepositoryFilter productReorderParameters);
   }
}
