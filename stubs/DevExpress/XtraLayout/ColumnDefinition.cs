// Stand-in for DevExpress.XtraLayout.ColumnDefinition (no registry serves DevExpress): a column
// of a table group, sized like a WinForms TableLayoutPanel column (Width in pixels or percent).
using System;
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class ColumnDefinition
    {
        private SizeType sizeType = SizeType.Percent;
        private double width = 50;

        internal Action Changed { get; set; }

        public SizeType SizeType
        {
            get => sizeType;
            set
            {
                sizeType = value;
                Changed?.Invoke();
            }
        }

        public double Width
        {
            get => width;
            set
            {
                width = value;
                Changed?.Invoke();
            }
        }
    }
}
