/*
 * Names a field and size for a card image, plus a portal-resource flag.
 */
namespace Nortavex.Previews.Models
{
    public class CardImageInfo
    {
        public bool IsFromPortalResource { get; set; }

        public string FieldName { get; set; }

        public SizeInfo Size { get; set; }
    }
}
