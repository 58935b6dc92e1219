// Stand-in for DevExpress.XtraBars.BarEditItem (no registry serves DevExpress): a bar item that
// shows an editor made from its repository item (a progress bar for
// RepositoryItemMarqueeProgressBar).
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars
{
    public class BarEditItem : BarItem
    {
        public BarEditItem()
        {
        }

        public BarEditItem(BarManager manager, RepositoryItem edit)
            : base(manager, null)
        {
            Edit = edit;
        }

        /// <summary>The value the editor shows; EditValueChanged follows each change.</summary>
        public object EditValue
        {
            get => editValue;
            set
            {
                if (Equals(editValue, value))
                {
                    return;
                }

                editValue = value;
                EditValueChanged?.Invoke(this, System.EventArgs.Empty);
            }
        }

        public event System.EventHandler EditValueChanged;

        private object editValue;

        public RepositoryItem Edit { get; set; }

        /// <summary>The width of the editor in a bar (0: its own width).</summary>
        public int EditWidth { get; set; }

        public int Width
        {
            get => EditWidth;
            set => EditWidth = value;
        }

        /// <summary>The editor takes the width the other links leave.</summary>
        public bool AutoFillWidth { get; set; }
    }
}
