/*
 * Dictionary filter for a grid column, naming a business object GUID.
 */
namespace Nortavex.Previews.Models
{
    public class ViewGridColumnDictionaryFilterInfo : ViewGridColumnFilterInfo
    {
        public string BusinessObjectGuid { get; set; }
    }
}
