/*
 * Builds a DevExpress map data adapter from a collection of TItem values.
 */
using System.Collections.Generic;
using DevExpress.XtraMap;

namespace Nortavex.Controls.Map
{
    public interface IOsmMapModelItemAdapterProvider<TItem>
    {
        IMapDataAdapter GetAdapter(ICollection<TItem> addresses);
    }
}
