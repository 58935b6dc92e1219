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

        /// <summary>The editor's border: NoBorder, Simple (a line) or the default sunken border.</summary>
        public new DevExpress.XtraEditors.Controls.BorderStyles BorderStyle
        {
            get => base.BorderStyle == System.Windows.Forms.BorderStyle.None ? DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                : base.BorderStyle == System.Windows.Forms.BorderStyle.FixedSingle ? DevExpress.XtraEditors.Controls.BorderStyles.Simple : DevExpress.XtraEditors.Controls.BorderStyles.Default;
            set => base.BorderStyle = value == DevExpress.XtraEditors.Controls.BorderStyles.NoBorder ? System.Windows.Forms.BorderStyle.None
                : value == DevExpress.XtraEditors.Controls.BorderStyles.Simple ? System.Windows.Forms.BorderStyle.FixedSingle : System.Windows.Forms.BorderStyle.Fixed3D;
        }

        /// <summary>The editor's Validating, then its Properties' (a handler of either may cancel).</summary>
        protected override void OnValidating(System.ComponentModel.CancelEventArgs e)
        {
            base.OnValidating(e);
            Properties.RaiseValidating(this, e);
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            EditValueChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
