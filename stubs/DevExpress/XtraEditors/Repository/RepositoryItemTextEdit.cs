// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemTextEdit (no registry serves
// DevExpress): the settings of a TextEdit, applied to its TextBox.
using System.Windows.Forms;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemTextEdit : RepositoryItem
    {
        private readonly TextBox owner;

        internal RepositoryItemTextEdit(TextBox owner)
        {
            this.owner = owner;
        }

        public bool UseSystemPasswordChar
        {
            get => owner.UseSystemPasswordChar;
            set => owner.UseSystemPasswordChar = value;
        }
    }
}
