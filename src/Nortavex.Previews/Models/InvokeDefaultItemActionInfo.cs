/*
 * Action that names the field holding an item ID.
 */
namespace Nortavex.Previews.Models
{
    public class InvokeDefaultItemActionInfo : ActionInfo
    {
        public string ItemIdFieldName { get; set; }
    }
}
