using System.Xml.Serialization;

namespace Nortavex.Previews.Models
{
    /// <summary>
    /// Concrete filters must be listed here to serialize inside ViewGridInfo.Filters.
    /// </summary>
    [XmlInclude(typeof(ViewGridColumnDictionaryFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnBrowseFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnDateFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnAmountFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnNumberFilterInfo))]
    [XmlInclude(typeof(ViewGridColumnFileTypeFilterInfo))]
    public abstract class ViewGridColumnFilterInfo
    {
        public string FieldName { get; set; }
    }

}
