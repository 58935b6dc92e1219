/*
 * Number filter for a grid column, with a filter form caption.
 */
namespace Nortavex.Previews.Models
{
    public class ViewGridColumnNumberFilterInfo : ViewGridColumnFilterInfo
    {
        public string FilterFormCaption { get; set; }
    }
}
