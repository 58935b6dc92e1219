/*
 * Holds one status group: id, name, a ShowInGroupItems count and optional order.
 */
namespace Nortavex.Controls.Activities
{
    public class KanbanGroupInfo
    {
        public long StatusId { get; set; }
        public string StatusName { get; set; }
        public int ShowInGroupItems { get; set; }
        public int? Order { get; set; }
    }
}
