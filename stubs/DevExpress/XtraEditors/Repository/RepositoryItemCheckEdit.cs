// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemCheckEdit : RepositoryItem
    {
    }
}
