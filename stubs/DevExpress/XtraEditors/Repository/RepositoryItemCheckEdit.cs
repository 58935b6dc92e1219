// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit (no registry serves
// DevExpress): the settings of a check box editor; in a grid a value shows as a check mark.
using System;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemCheckEdit : RepositoryItem
    {
        public string Caption { get; set; }

        public StyleIndeterminate NullStyle { get; set; }

        public CheckBoxOptions CheckBoxOptions { get; set; } = new CheckBoxOptions();

        public int RadioGroupIndex { get; set; } = -1;

        public object ValueChecked { get; set; } = true;

        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            if (editValue == null || editValue == DBNull.Value)
            {
                return NullStyle == StyleIndeterminate.Grayed ? "\u25A1" : string.Empty;
            }

            return Equals(editValue, ValueChecked) || (editValue is bool b && b) ? "\u2611" : "\u2610";
        }
    }
}
