// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemProgressBar (no registry serves
// DevExpress): a value shown as progress between Minimum and Maximum; in a grid cell, as a
// percentage.
using System;
using System.Globalization;
using DevExpress.Utils;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemProgressBar : RepositoryItem
    {
        public int Minimum { get; set; }

        public int Maximum { get; set; } = 100;

        public bool ShowTitle { get; set; }

        public bool PercentView { get; set; } = true;

        public DevExpress.XtraEditors.Controls.ProgressViewStyle ProgressViewStyle { get; set; }

        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            if (editValue == null || editValue == DBNull.Value || Maximum <= Minimum)
            {
                return string.Empty;
            }

            var value = Convert.ToDouble(editValue, CultureInfo.InvariantCulture);
            return ((value - Minimum) / (Maximum - Minimum)).ToString("P0", CultureInfo.CurrentCulture);
        }
    }
}
