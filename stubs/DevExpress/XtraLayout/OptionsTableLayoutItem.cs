// Stand-in for DevExpress.XtraLayout.OptionsTableLayoutItem (no registry serves DevExpress): the
// cell of a table group that an item takes.
using System;

namespace DevExpress.XtraLayout
{
    public class OptionsTableLayoutItem
    {
        private readonly Action changed;
        private int columnIndex;
        private int rowIndex;

        internal OptionsTableLayoutItem(Action changed)
        {
            this.changed = changed;
        }

        public int ColumnIndex
        {
            get => columnIndex;
            set
            {
                columnIndex = value;
                changed();
            }
        }

        public int RowIndex
        {
            get => rowIndex;
            set
            {
                rowIndex = value;
                changed();
            }
        }
    }
}
