/*
 * Property list view that adds nothing to the inherited query and named SQL list.
 */
namespace Nortavex.Previews.Models
{
    public class ViewPropertyListInfo : ViewTypeDataLinksInfo
    {
    }
}
