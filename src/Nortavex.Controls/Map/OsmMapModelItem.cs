/*
 * Map point record; Latitude and Longitude place its pin, and Id finds the item again from a
 * clicked pin.
 */
namespace Nortavex.Controls.Map
{
    public class OsmMapModelItem
    {
        public long Id { get; set; }
        public string Caption { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public decimal Latitude { get; set; }
        public decimal Longitude { get; set; }
    }
}
