/*
 * Card view that adds a caption field, minimum card size, image and view mode name to the list
 * columns and actions.
 */
namespace Nortavex.Previews.Models
{
    public class ViewCardInfo : ViewListInfo
    {
        public string CaptionFieldName { get; set; }

        public SizeInfo CardMinSize { get; set; }

        public CardImageInfo CardImage { get; set; }

        public string ViewModeName { get; set; }
    }
}
