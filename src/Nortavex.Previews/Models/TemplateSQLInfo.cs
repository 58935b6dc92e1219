/*
 * SQLInfo subtype that adds no members; its Text and ToString come from SQLInfo.
 */
namespace Nortavex.Previews.Models
{
    public class TemplateSQLInfo : SQLInfo
    {
        
    }
}
