/*
 * Initialised with a business item; builds a map view asynchronously for account ids, with a
 * callback taking a long and context actions.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using System.Threading.Tasks;
using Nortavex.Controls.Map;

namespace Nortavex.Business.Map
{
    public interface IOsmMapController
    {
        void Init(BusinessItem item);

        Task<IOsmMapView> GetMap(
            IEnumerable<long> accountIds,
            System.Action<long> action,
            IEnumerable<OsmMapContextAction> contextActions);
    }
}
