// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemButtonEdit : RepositoryItem
    {
    }
}
