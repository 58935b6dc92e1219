/*
 * Map view model: the items to pin, the provider turning them into a map data adapter, and the pin
 * context-menu actions.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.Map
{
    public class OsmMapModel : ModalViewModel<OsmMapModelLayout, OsmMapModelItem>
    {
        public ICollection<OsmMapModelItem> Items { get; set; }

        public IOsmMapModelItemAdapterProvider<OsmMapModelItem> AdapterProvider { get; set; }
        public IEnumerable<OsmMapContextAction> ContextActions { get; set; }
    }
}
