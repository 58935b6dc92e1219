/*
 * Names an item type GUID and the fields that hold the item ID and BOID.
 */
namespace Nortavex.Previews.Models
{
    public class MenuActionsInfo
    {
        public string ItemTypeGuid { get; set; }

        public string ItemIdFieldName { get; set; }

        public string ItemBoidFieldName { get; set; }
    }
}
