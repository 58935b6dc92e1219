using System.Xml.Serialization;

namespace Nortavex.Previews.Models
{
    /// <summary>
    /// Concrete filters must be listed here to serialize inside ViewGridInfo.Filters; the number
    /// and file-type filters are not included.
    /// </summary>
    [XmlInclude(typeof(ViewGridColumnDictionaryFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnBrowseFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnDateFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnAmountFilterInfo))]
    public abstract class ViewGridColumnFilterInfo
    {
        public string FieldName { get; set; }
    }

}
