// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit (no registry serves
// DevExpress): the settings of a multi-line text editor.
namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemMemoEdit : RepositoryItemTextEdit
    {
    }
}
