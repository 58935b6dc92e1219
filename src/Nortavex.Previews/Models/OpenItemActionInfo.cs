/*
 * Open action that names an item ID field; its XmlIgnore delegate takes a long ID and an
 * IInteractive.
 */
namespace Nortavex.Previews.Models
{
    using OblaTec.BW2Browser;
    using System;
    using System.Xml.Serialization;

    public class OpenItemActionInfo : ActionInfo
    {
        public string OpenItemIdFieldName { get; set; }

        [XmlIgnore]
        public Action<long, IInteractive> CustomAction { get; set; }
    }
}
