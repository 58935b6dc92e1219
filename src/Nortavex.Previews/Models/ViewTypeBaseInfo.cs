/*
 * Abstract base of the view types. XmlInclude names the nine subclasses the serializer can read
 * and write, so any new serialized view type must be listed here.
 */
using System.Xml.Serialization;

namespace Nortavex.Previews.Models
{
    [XmlInclude(typeof(ViewRazorHtmlInfo))]
    [XmlInclude(typeof(ViewGridInfo))]
    [XmlInclude(typeof(ViewTreeInfo))]
    [XmlInclude(typeof(ViewPropertyListInfo))]
    [XmlInclude(typeof(ViewCustomInfo))]
    [XmlInclude(typeof(ViewCardInfo))]
    [XmlInclude(typeof(ViewTemplateInfo))]
    [XmlInclude(typeof(ViewChartInfo))]
    [XmlInclude(typeof(ViewGaugeInfo))]
    public abstract class ViewTypeBaseInfo
    {

    }
}
