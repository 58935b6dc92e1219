/*
 * Custom view named by a string, with its layout kept as raw XML.
 */
using System.Xml;

namespace Nortavex.Previews.Models
{
    public class ViewCustomInfo : ViewTypeBaseInfo
    {
        public string Name { get; set; }

        public XmlElement CustomLayoutInfo { get; set; }
    }
}
