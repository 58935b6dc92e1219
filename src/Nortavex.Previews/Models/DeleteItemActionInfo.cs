/*
 * Delete action that names an item ID field; its XmlIgnore delegate takes a collection of item IDs
 * and an IInteractive.
 */
namespace Nortavex.Previews.Models
{
    using OblaTec.BW2Browser;
    using System;
    using System.Collections.Generic;
    using System.Xml.Serialization;
    using Nortavex.ObjectModel;

    public class DeleteItemActionInfo : ActionInfo
    {
        public string OpenItemIdFieldName { get; set; }

        [XmlIgnore]
        public Action<ICollection<ItemUniqueId>, IInteractive> CustomAction { get; set; }
    }
}
