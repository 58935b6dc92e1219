// Stand-in for DevExpress.XtraEditors.BaseEdit (no registry serves DevExpress): an editor that
// hosts the WinForms control doing its work (a DateTimePicker, a NumericUpDown...) and offers its
// value as EditValue; EditValueChanged follows the value, so EditValue can be data-bound.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public abstract class BaseEdit : Control
    {
        protected BaseEdit(Control inner)
        {
            Inner = inner;
            inner.Dock = DockStyle.Fill;
            Controls.Add(inner);
            Height = inner.PreferredSize.Height;
            inner.KeyDown += (s, e) => OnKeyDown(e);
            inner.Leave += (s, e) => OnLeave(e);
        }

        public event EventHandler EditValueChanged;

        public abstract object EditValue { get; set; }

        /// <summary>The WinForms control that does the editor's work.</summary>
        protected Control Inner { get; }

        protected override Size DefaultSize => new Size(100, 20);

        protected virtual void OnEditValueChanged()
        {
            EditValueChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
