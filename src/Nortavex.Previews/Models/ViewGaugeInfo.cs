/*
 * Gauge view with a float minimum and maximum and a value field name.
 */
namespace Nortavex.Previews.Models
{
    public class ViewGaugeInfo : ViewTypeDataInfo
    {
        public float MinValue { get; set; }

        public float MaxValue { get; set; }

        public string ValueFieldName { get; set; }
    }
}
