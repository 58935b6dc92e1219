// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System;
using System.Globalization;
using System.Runtime.InteropServices;

namespace OfficeStandIn.Excel
{
    /// <summary>
    /// A block of cells of a sheet. Value and Text read the top-left cell; setting Value fills
    /// every cell of a block (for whole rows or columns only the cells already filled).
    /// </summary>
    [ComVisible(true)]
    public class Range
    {
        private readonly Worksheet sheet;
        private readonly int top, left, bottom, right;

        internal Range(Worksheet sheet, int top, int left, int bottom, int right)
        {
            this.sheet = sheet;
            this.top = top; this.left = left; this.bottom = bottom; this.right = right;
            Font = new Font();
            Interior = new Interior();
        }

        public Worksheet Worksheet => sheet;
        public int Row => top;
        public int Column => left;
        public Font Font { get; }
        public Interior Interior { get; }
        public object HorizontalAlignment { get; set; }
        public object VerticalAlignment { get; set; }
        public object ColumnWidth { get; set; }
        public object RowHeight { get; set; }
        public int Count => (bottom - top + 1) * (right - left + 1);

        private bool IsHuge => (long)(bottom - top + 1) * (right - left + 1) > 100000;

        /// <summary>Cells(row, column) relative to the top-left cell. Assigning sets the cell's value.</summary>
        public object this[int row, int column]
        {
            get => new Range(sheet, top + row - 1, left + column - 1, top + row - 1, left + column - 1);
            set => ((Range)this[row, column]).Value = value;
        }


        public object Value
        {
            get => sheet.Values.TryGetValue((top, left), out var v) ? v : null;
            set
            {
                if (IsHuge)
                {
                    foreach (var key in new System.Collections.Generic.List<(int Row, int Col)>(sheet.Values.Keys))
                        if (Contains(key.Row, key.Col)) Set(key.Row, key.Col, value);
                    return;
                }
                for (int r = top; r <= bottom; r++)
                    for (int c = left; c <= right; c++)
                        Set(r, c, value);
            }
        }

        public object Value2 { get => Value; set => Value = value; }

        public object Formula { get => Value; set => Value = value; }

        /// <summary>The top-left cell as shown (numbers with the invariant culture).</summary>
        public string Text => Convert.ToString(Value, CultureInfo.InvariantCulture) ?? "";

        public object NumberFormat
        {
            get => sheet.Formats.TryGetValue((top, left), out var f) ? f : "General";
            set => sheet.Formats[(top, left)] = Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        public string Address => "$" + Worksheet.ColumnName(left) + "$" + top
            + (bottom != top || right != left ? ":$" + Worksheet.ColumnName(right) + "$" + bottom : "");

        public Range EntireColumn => new Range(sheet, 1, left, Worksheet.MaxRows, right);
        public Range EntireRow => new Range(sheet, top, 1, bottom, Worksheet.MaxColumns);
        public Range Cells => this;

        public void Select() { }
        public void Activate() { }
        public void AutoFit() { }
        public void Clear() => Value = null;

        /// <summary>The first cell (row by row) whose text contains what, ignoring case; Nothing when none.</summary>
        public Range Find(object what, object after = null, object lookIn = null, object lookAt = null, object searchOrder = null,
            object searchDirection = null, object matchCase = null, object matchByte = null, object searchFormat = null)
        {
            if (what == null) return null;
            LastSearch = Convert.ToString(what, CultureInfo.InvariantCulture);
            return Next(after as Range);
        }

        /// <summary>The next match of the last Find after the given cell, wrapping around; Nothing when nothing matches.</summary>
        public Range FindNext(object after = null) => LastSearch == null ? null : Next(after as Range);

        [ThreadStatic] private static string LastSearch;

        private Range Next(Range after)
        {
            (int Row, int Col)? first = null, next = null;
            foreach (var kv in sheet.Values)
            {
                if (!Contains(kv.Key.Row, kv.Key.Col)) continue;
                var text = Convert.ToString(kv.Value, CultureInfo.InvariantCulture) ?? "";
                if (text.IndexOf(LastSearch, StringComparison.OrdinalIgnoreCase) < 0) continue;
                if (first == null || Before(kv.Key, first.Value)) first = kv.Key;
                if (after != null && Before((after.top, after.left), kv.Key) && (next == null || Before(kv.Key, next.Value))) next = kv.Key;
            }
            var hit = next ?? first;
            return hit == null ? null : new Range(sheet, hit.Value.Row, hit.Value.Col, hit.Value.Row, hit.Value.Col);
        }

        private static bool Before((int Row, int Col) a, (int Row, int Col) b) => a.Row < b.Row || (a.Row == b.Row && a.Col < b.Col);

        private bool Contains(int r, int c) => r >= top && r <= bottom && c >= left && c <= right;

        private void Set(int r, int c, object value)
        {
            if (value == null || (value is string s && s == "")) sheet.Values.Remove((r, c));
            else sheet.Values[(r, c)] = value;
        }
    }

    [ComVisible(true)]
    public class Font
    {
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public object Underline { get; set; }
        public object Size { get; set; }
        public object Name { get; set; }
        public object Color { get; set; }
    }

    [ComVisible(true)]
    public class Interior
    {
        public object Color { get; set; }
        public object ColorIndex { get; set; }
        public object Pattern { get; set; }
    }

    [ComVisible(true)]
    public class Pictures
    {
        /// <summary>Pictures are not kept; the call does nothing.</summary>
        public object Insert(string fileName) => null;
    }
}
