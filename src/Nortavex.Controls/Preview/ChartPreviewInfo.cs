/*
 * Plain settings holder naming a chart preview's view type, argument and value fields, and its
 * legend and crosshair text patterns.
 */
namespace Nortavex.Controls.Preview
{
    public class ChartPreviewInfo
    {
        public string Name { get; set; }

        public string ViewTypeName { get; set; }

        public string ArgumentFieldName { get; set; }

        public string ValueFieldName { get; set; }

        public string LegendTextPattern { get; set; }

        public string CrosshairLabelPattern { get; set; }
    }
}
