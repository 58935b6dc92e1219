/*
 * Browse filter that names a business object GUID and a restriction SQL string.
 */
namespace Nortavex.Previews.Models
{
    public class ViewGridColumnBrowseFilterInfo : ViewGridColumnFilterInfo
    {
        public string BusinessObjectGuid { get; set; }

        public string RestrictionSQL { get; set; }
    }
}
