// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemCollection (no registry serves
// DevExpress): the editor settings a control holds for its items.
using System.Collections.ObjectModel;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemCollection : Collection<RepositoryItem>
    {
        public void AddRange(RepositoryItem[] items)
        {
            foreach (var item in items)
            {
                Add(item);
            }
        }
    }
}
