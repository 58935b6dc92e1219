/*
 * One chart item with a name, view type name, argument and value field names, and legend and
 * crosshair label patterns.
 */
namespace Nortavex.Previews.Models
{
    public class ViewChartItemInfo
    {
        public string Name { get; set; }

        public string ViewTypeName { get; set; }

        public string ArgumentFieldName { get; set; }

        public string ValueFieldName { get; set; }

        public string LegendTextPattern { get; set; }

        public string CrosshairLabelPattern { get; set; }
    }
}
