/*
 * Loads the rental object disposition model: the whole model through an SQL filter string, single
 * usage entries by item id and boid against a resource dictionary keyed by long, and a check
 * whether an item update applies.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Nortavex.Controls.ResourceDisposition;
using Nortavex.Controls.ResourceDisposition.RentalObject;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CustomerServices.Rental
{
   public interface IRentalObjectDispositionLoader
   {
      bool IsItemUpdateApplicable(ItemUniqueId itemUniqueId);

      Task<ResourceDispositionModel<ResourceInfo, RentalObjectUsageInfo>> LoadModelAsync(string filterSql);

      Task<RentalObjectUsageInfo> LoadModelItemAsync(long itemId, long itemBoid, IDictionary<long, ResourceInfo> resources);
   }
}
