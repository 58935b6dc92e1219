// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace OfficeStandIn.Excel
{
    [ComVisible(true)]
    public class Sheets : IEnumerable
    {
        private readonly Workbook book;
        private readonly List<Worksheet> sheets = new List<Worksheet>();

        internal Sheets(Workbook book) => this.book = book;

        public int Count => sheets.Count;

        /// <summary>By 1-based position or by name.</summary>
        public Worksheet this[object index]
        {
            get
            {
                if (index is string name) return sheets.Find(s => string.Equals(s.Name, name, System.StringComparison.OrdinalIgnoreCase));
                return sheets[System.Convert.ToInt32(index) - 1];
            }
        }


        public Worksheet Add(object before = null, object after = null, object count = null, object type = null)
        {
            var sheet = new Worksheet(book, "Sheet" + (sheets.Count + 1));
            sheets.Add(sheet);
            return sheet;
        }

        public IEnumerator GetEnumerator() => sheets.GetEnumerator();
    }
}
