/*
 * Plain data for one template relation; AddRelations copies each of its values into a new relation
 * item.
 */
namespace Nortavex.Business.Activities.Generation.Templates
{
    public class RelationTemplate
    {
        public long RelatedItemId { get; set; }
        
        public long PriorityDimensionId { get; set; }
        
        public long FlagDimensionId { get; set; }
        
        public string Remarks { get; set; }
    }
}
