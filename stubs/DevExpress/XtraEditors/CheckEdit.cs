// Stand-in for DevExpress.XtraEditors.CheckEdit (no registry serves DevExpress): a WinForms
// CheckBox; EditValueChanged follows the checked state. Check edits of one radio group check one at a time.
using System;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class CheckEdit : CheckBox
    {
        public event EventHandler EditValueChanged;

        public RepositoryItemCheckEdit Properties { get; } = new RepositoryItemCheckEdit();

        public bool AutoSizeInLayoutControl { get; set; }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (Properties.Caption != null)
            {
                Text = Properties.Caption;
            }

            AutoCheck = Properties.RadioGroupIndex < 0;
        }

        /// <summary>A radio-style check edit unchecks the others of its radio group.</summary>
        protected override void OnClick(EventArgs e)
        {
            if (Properties.RadioGroupIndex >= 0)
            {
                Checked = true;
                foreach (var other in Parent?.Controls.OfType<CheckEdit>() ?? new CheckEdit[0])
                {
                    if (other != this && other.Properties.RadioGroupIndex == Properties.RadioGroupIndex)
                    {
                        other.Checked = false;
                    }
                }
            }

            base.OnClick(e);
        }

        protected override void OnCheckedChanged(EventArgs e)
        {
            base.OnCheckedChanged(e);
            EditValueChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
