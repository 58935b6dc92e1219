// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemMarqueeProgressBar (no registry
// serves DevExpress): the settings of a running (marquee) progress bar; a bar item that edits
// with it shows a WinForms marquee progress bar in StartColor.
using System.Drawing;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemMarqueeProgressBar : RepositoryItem
    {
        public ProgressViewStyle ProgressViewStyle { get; set; } = ProgressViewStyle.Broken;

        public Color StartColor { get; set; } = Color.Empty;

        public Color EndColor { get; set; } = Color.Empty;
    }
}
