/*
 * Builds a DevExpress list adapter over a ToList snapshot of the items, so later changes to the
 * collection do not reach the map. Mapping strings must match OsmMapModelItem property names.
 * Latitude and Longitude position each pushpin, Caption is its text, and the four attributes stay
 * readable from pins; the view uses Id to find the clicked item.
 */
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraMap;

namespace Nortavex.Controls.Map
{
    public class OsmMapModelItemAdapterProvider : IOsmMapModelItemAdapterProvider<OsmMapModelItem>
    {
        public IMapDataAdapter GetAdapter(ICollection<OsmMapModelItem> addresses)
        {
            var adapter = new ListSourceDataAdapter();
            adapter.DataSource = addresses.ToList();
            adapter.Mappings.Latitude = "Latitude";
            adapter.Mappings.Longitude = "Longitude";
            adapter.Mappings.Text = "Caption";
            adapter.AttributeMappings.Add(new MapItemAttributeMapping { Member = "Name", Name = "Name" });
            adapter.AttributeMappings.Add(new MapItemAttributeMapping { Member = "Id", Name = "Id" });
            adapter.AttributeMappings.Add(new MapItemAttributeMapping { Member = "Caption", Name = "Caption" });
            adapter.AttributeMappings.Add(new MapItemAttributeMapping { Member = "Description", Name = "Description" });
            adapter.DefaultMapItemType = MapItemType.Pushpin;
            return adapter;
        }
    }
}
