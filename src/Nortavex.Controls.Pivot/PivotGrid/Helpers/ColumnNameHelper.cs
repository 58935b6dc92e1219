/*
 * Builds derived column names from a base column name: a suffix for the formatted copy and a
 * prefix for the translated one. For example, Amount gives Amount_Formatted and Translate_Amount.
 * The Column overload uses the column's Name, and a null column or name throws
 * ArgumentNullException.
 */
using System;

namespace Nortavex.Controls.Pivot.PivotGrid.Helpers
{
    public static class ColumnNameHelper
    {
        public static string GetFormattedColumnName(OblaTec.BW2Browser.Tools.Column column)
        {
            if (column == null)
            {
                throw new ArgumentNullException(nameof(column));
            }

            return GetFormattedColumnName(column.Name);
        }

        public static string GetFormattedColumnName(string columnName)
        {
            if (columnName == null)
            {
                throw new ArgumentNullException(nameof(columnName));
            }

            return columnName + "_Formatted";
        }

        public static string GetTranslatedColumnName(string columnName)
        {
            if (columnName == null)
            {
                throw new ArgumentNullException(nameof(columnName));
            }

            return "Translate_" + columnName;
        }
    }
}
