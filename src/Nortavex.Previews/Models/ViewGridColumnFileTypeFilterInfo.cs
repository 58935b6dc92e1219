/*
 * File type filter for a grid column, with a filter form caption.
 */
namespace Nortavex.Previews.Models
{
    public class ViewGridColumnFileTypeFilterInfo : ViewGridColumnFilterInfo
    {
        public string FilterFormCaption { get; set; }
    }
}
