// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit (no registry serves
// DevExpress): the settings of a multi-line text editor.
namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemMemoEdit : RepositoryItemTextEdit
    {
        /// <summary>The lines shown at once (0: as many as fit).</summary>
        public int LinesCount { get; set; }

        public System.Windows.Forms.Padding Padding { get; set; }

        public System.Windows.Forms.Padding MaskBoxPadding { get; set; }
    }
}
