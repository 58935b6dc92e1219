/*
 * Create-item action set up by a type GUID string and field-to-property setters; CustomAction is a
 * delegate, so XmlIgnore keeps it out of serialization.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Nortavex.Previews.Models
{
    public class CreateItemActionInfo : ActionInfo
    {
        public string MainItemIdFieldName { get; set; }

        public string CreateItemTypeGuid { get; set; }

        public List<CreateItemPropertySetterInfo> PropertySetters { get; set; }

        [XmlIgnore]
        public Action<string, IInteractive> CustomAction { get; set; }
    }
}
