// Stand-in for DevExpress.Utils.FormatInfo (no registry serves DevExpress): a format type and a
// .NET format string for displayed values.
using System;

namespace DevExpress.Utils
{
    public class FormatInfo
    {
        public FormatType FormatType { get; set; }

        public string FormatString { get; set; } = string.Empty;

        public void Assign(FormatInfo info)
        {
            FormatType = info.FormatType;
            FormatString = info.FormatString;
        }

        /// <summary>Formats a value as the stand-in controls display it.</summary>
        public string GetDisplayText(object value)
        {
            if (value == null || value == DBNull.Value)
            {
                return string.Empty;
            }

            if (FormatType != FormatType.None && !string.IsNullOrEmpty(FormatString) && value is IFormattable formattable)
            {
                return FormatString.Contains("{")
                    ? string.Format(FormatString, value)
                    : formattable.ToString(FormatString, null);
            }

            return value.ToString();
        }
    }
}
