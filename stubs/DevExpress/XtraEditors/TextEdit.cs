// Stand-in for DevExpress.XtraEditors.TextEdit (no registry serves DevExpress): a WinForms
// TextBox whose EditValue is its text (bindable: EditValueChanged follows TextChanged).
using System;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class TextEdit : TextBox
    {
        public TextEdit()
        {
            Properties = new RepositoryItemTextEdit(this);
        }

        public event EventHandler EditValueChanged;

        public object EditValue
        {
            get => Text;
            set => Text = Convert.ToString(value);
        }

        public RepositoryItemTextEdit Properties { get; }

        public object StyleController { get; set; }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            EditValueChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
