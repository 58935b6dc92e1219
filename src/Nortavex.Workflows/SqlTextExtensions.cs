using System.Globalization;

namespace Nortavex.Workflows
{
    /// <summary>
    /// SQL text of the ids the workflow queries compare with, as BW2GlobalModule.CDBStr gives it
    /// for text: numbers are written the same way in every culture.
    /// </summary>
    internal static class SqlTextExtensions
    {
        public static string CDBStr(this long value)
        {
            return value.ToString(CultureInfo.InvariantCulture);
        }
    }
}
