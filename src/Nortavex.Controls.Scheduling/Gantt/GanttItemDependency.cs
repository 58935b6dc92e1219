/*
 * Links a dependent Gantt item to its parent by Id. The constructor takes the dependent Id first.
 */
namespace Nortavex.Controls.Gantt
{
    public class GanttItemDependency
    {
        public GanttItemDependency(long dependentId, long parentId)
        {
            DependentId = dependentId;
            ParentId = parentId;
        }

        public long DependentId { get; set; }

        public long ParentId { get; set; }
    }
}
