/*
 * Abstract event-triggered action; the serializer handles only the subclasses named by XmlInclude,
 * so a new action type must be added there.
 */
using OblaTec.BW2Browser;
using System.Xml.Serialization;

namespace Nortavex.Previews.Models
{
    [XmlInclude(typeof(OpenItemActionInfo))]
    [XmlInclude(typeof(CreateItemActionInfo))]
    [XmlInclude(typeof(InvokeDefaultItemActionInfo))]
    [XmlInclude(typeof(DeleteItemActionInfo))]
    public abstract class ActionInfo
    {
        public string EventName { get; set; }

        public int? Clicks { get; set; }

        public string EventFieldName { get; set; }
    }
}
