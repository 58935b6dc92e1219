// Stand-in for DevExpress.XtraPivotGrid.PivotCustomDrawFieldValueEventArgs (no registry serves DevExpress): lets a handler set the
// appearance of a row or column value header.
using System;
using DevExpress.Utils;

namespace DevExpress.XtraPivotGrid
{
    public class PivotCustomDrawFieldValueEventArgs : EventArgs
    {
        internal PivotCustomDrawFieldValueEventArgs(PivotFieldValueItem item, PivotGridValueType valueType, AppearanceObject appearance)
        {
            Item = item;
            ValueType = valueType;
            Appearance = appearance;
        }

        public PivotFieldValueItem Item { get; }

        public PivotGridValueType ValueType { get; }

        public AppearanceObject Appearance { get; }
    }
}
