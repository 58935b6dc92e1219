/*
 * Template view with a code string and an XML transformation document.
 */
using System.Xml;

namespace Nortavex.Previews.Models
{
    public class ViewTemplateInfo : ViewTypeBaseInfo
    {
        public string Code { get; set; }

        public XmlDocument TransformationInfo { get; set; }
    }
}
