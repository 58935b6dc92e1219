/*
 * Holds a BOID together with a property name and a caption. The values are set once in the
 * constructor and cannot be changed from outside the class.
 */
namespace Nortavex.Business.Common.ItemFollowing
{
    public class ItemAssignmentEntry
    {
        public long Boid { get; private set; }
        public string PropertyName { get; private set; }
        public string Caption { get; private set; }

        public ItemAssignmentEntry(long boid, string propertyName, string caption)
        {
            Boid = boid;
            PropertyName = propertyName;
            Caption = caption;
        }
    }
}
