/*
 * Holds a folder id, its parent id and a business object id.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Controls.Explorer
{
    public class TagFolderInfo
    {
        public long Id { get; set; }
        public long ParentId { get; set; }
        public long BusinessObjectId { get; set; }
    }
}
