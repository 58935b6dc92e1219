// Stand-in for DevExpress.XtraLayout.RowDefinition (no registry serves DevExpress): a row of a
// table group, sized like a WinForms TableLayoutPanel row (Height in pixels or percent).
using System;
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class RowDefinition
    {
        internal const double DefaultHeight = 30;

        private SizeType sizeType = SizeType.Absolute;
        private double height = DefaultHeight;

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

        public double Height
        {
            get => height;
            set
            {
                height = value;
                Changed?.Invoke();
            }
        }
    }
}
