/*
 * Holds a query split into sections and joins them into one SQL text.
 */
using System.Text;
using Nortavex.Utils;

namespace Nortavex.Previews.Models
{
    public class CustomSQLInfo : SQLBaseInfo
    {
        public string VariablesSQLSection { get; set; }

        public string SelectSQLSection { get; set; }

        public string FromSQLSection { get; set; }

        public string WhereSQLSection { get; set; }

        public string OrderSQLSection { get; set; }

        /// <summary>
        /// Variables, Where and Order are skipped when IsEmpty returns true, while Select and From
        /// are always appended, each on its own line. For example, 'SELECT a' and 'FROM t' with the
        /// rest empty give 'SELECT a', newline, 'FROM t', newline.
        /// </summary>
        public override string ToString()
        {
            var result = new StringBuilder();
            if (!VariablesSQLSection.IsEmpty())
                result.AppendLine(VariablesSQLSection);
            result.AppendLine(SelectSQLSection);
            result.AppendLine(FromSQLSection);
            if (!WhereSQLSection.IsEmpty())
                result.AppendLine(WhereSQLSection);
            if (!OrderSQLSection.IsEmpty())
                result.AppendLine(OrderSQLSection);
            return result.ToString();
        }
    }
}
