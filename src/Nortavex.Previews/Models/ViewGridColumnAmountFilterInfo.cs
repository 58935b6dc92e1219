/*
 * Amount filter for a grid column, with a filter form caption.
 */
namespace Nortavex.Previews.Models
{
    public class ViewGridColumnAmountFilterInfo : ViewGridColumnFilterInfo
    {
        public string FilterFormCaption { get; set; }
    }
}
