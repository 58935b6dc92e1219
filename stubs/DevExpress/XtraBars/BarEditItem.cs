// Stand-in for DevExpress.XtraBars.BarEditItem (no registry serves DevExpress): a bar item that
// shows an editor made from its repository item (a progress bar for
// RepositoryItemMarqueeProgressBar).
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars
{
    public class BarEditItem : BarItem
    {
        public RepositoryItem Edit { get; set; }

        /// <summary>The editor takes the width the other links leave.</summary>
        public bool AutoFillWidth { get; set; }
    }
}
