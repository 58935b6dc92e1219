// Stand-in for DevExpress.XtraEditors.ScrollBarBase (no registry serves DevExpress): a scroll bar
// of the stand-in controls: a WinForms HScrollBar or VScrollBar inside, with its Value, Maximum
// and ValueChanged.
using System;
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public abstract class ScrollBarBase : Control
    {
        private readonly ScrollBar bar;

        protected ScrollBarBase(ScrollBar bar)
        {
            this.bar = bar;
            bar.Dock = DockStyle.Fill;
            bar.ValueChanged += (s, e) => ValueChanged?.Invoke(this, EventArgs.Empty);
            Controls.Add(bar);
        }

        public event EventHandler ValueChanged;

        public int Value
        {
            get => bar.Value;
            set => bar.Value = Math.Max(bar.Minimum, Math.Min(value, Math.Max(bar.Minimum, bar.Maximum - bar.LargeChange + 1)));
        }

        public int Maximum
        {
            get => bar.Maximum;
            set => bar.Maximum = value;
        }

        public int LargeChange
        {
            get => bar.LargeChange;
            set => bar.LargeChange = value;
        }

        public int SmallChange
        {
            get => bar.SmallChange;
            set => bar.SmallChange = value;
        }
    }
}
