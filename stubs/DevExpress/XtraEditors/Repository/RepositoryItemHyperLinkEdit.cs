// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit (no registry serves
// DevExpress): a text editor whose value is shown as a link.
namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemHyperLinkEdit : RepositoryItemButtonEdit
    {
    }
}
