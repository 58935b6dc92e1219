// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItem (no registry serves DevExpress):
// an editor's settings, kept apart from the editor control.
using DevExpress.LookAndFeel;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItem
    {
        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();
    }
}
