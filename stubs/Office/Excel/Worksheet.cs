// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace OfficeStandIn.Excel
{
    /// <summary>
    /// One sheet: its cells (by 1-based row and column) with their values and number formats.
    /// </summary>
    [ComVisible(true)]
    public class Worksheet
    {
        internal const int MaxRows = 1048576;
        internal const int MaxColumns = 16384;

        internal readonly Dictionary<(int Row, int Col), object> Values = new Dictionary<(int, int), object>();
        internal readonly Dictionary<(int Row, int Col), string> Formats = new Dictionary<(int, int), string>();

        internal Worksheet(Workbook book, string name)
        {
            Parent = book;
            Name = name;
            QueryTables = new QueryTables(this);
            Pictures = new Pictures();
        }

        public Workbook Parent { get; }
        public string Name { get; set; }
        public QueryTables QueryTables { get; }
        public Pictures Pictures { get; }

        /// <summary>All cells; Cells(row, column) is one cell.</summary>
        public Range Cells => new Range(this, 1, 1, MaxRows, MaxColumns);

        public Range Rows => Cells;
        public Range Columns => Cells;

        /// <summary>The block from A1 to the last filled row and column (A1 alone when empty).</summary>
        public Range UsedRange
        {
            get
            {
                if (Values.Count == 0) return new Range(this, 1, 1, 1, 1);
                return new Range(this, 1, 1, Values.Keys.Max(k => k.Row), Values.Keys.Max(k => k.Col));
            }
        }

        /// <summary>A cell range by address, e.g. "A1" or "A1:C3".</summary>
        public Range Range(string address)
        {
            var parts = address.Replace("$", "").Split(':');
            var a = Parse(parts[0]);
            var b = parts.Length > 1 ? Parse(parts[1]) : a;
            return new Range(this, a.Row, a.Col, b.Row, b.Col);
        }

        public void Activate() { }
        public void PrintPreview(object enableChanges = null) { }

        internal static (int Row, int Col) Parse(string cell)
        {
            int col = 0, i = 0;
            while (i < cell.Length && char.IsLetter(cell[i])) col = col * 26 + (char.ToUpperInvariant(cell[i++]) - 'A' + 1);
            return (int.Parse(cell.Substring(i), CultureInfo.InvariantCulture), col);
        }

        internal static string ColumnName(int col)
        {
            var sb = new StringBuilder();
            while (col > 0) { col--; sb.Insert(0, (char)('A' + col % 26)); col /= 26; }
            return sb.ToString();
        }

        /// <summary>Fills the sheet from tab-separated lines, starting at (row, col).</summary>
        internal void LoadText(string text, int row = 1, int col = 1)
        {
            var lines = text.Replace("\r\n", "\n").Split('\n');
            int count = lines.Length;
            if (count > 0 && lines[count - 1] == "") count--;
            for (int r = 0; r < count; r++)
            {
                var fields = lines[r].Split('\t');
                for (int c = 0; c < fields.Length; c++)
                    if (fields[c] != "") Values[(row + r, col + c)] = fields[c];
            }
        }

        /// <summary>The used range as tab-separated lines.</summary>
        internal string ToText()
        {
            if (Values.Count == 0) return "";
            int rows = Values.Keys.Max(k => k.Row), cols = Values.Keys.Max(k => k.Col);
            var sb = new StringBuilder();
            for (int r = 1; r <= rows; r++)
            {
                for (int c = 1; c <= cols; c++)
                {
                    if (c > 1) sb.Append('\t');
                    if (Values.TryGetValue((r, c), out var v)) sb.Append(Convert.ToString(v, CultureInfo.InvariantCulture));
                }
                sb.Append("\r\n");
            }
            return sb.ToString();
        }
    }
}
