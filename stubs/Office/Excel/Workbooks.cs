// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace OfficeStandIn.Excel
{
    [ComVisible(true)]
    public class Workbooks : IEnumerable
    {
        private readonly Application app;
        private readonly List<Workbook> books = new List<Workbook>();

        internal Workbooks(Application app) => this.app = app;

        public int Count => books.Count;

        /// <summary>1-based, as in Excel.</summary>
        public Workbook this[int index] => books[index - 1];


        /// <summary>A new workbook with one sheet; a template file (tab-separated text) is read into it.</summary>
        public Workbook Add(object template = null)
        {
            var book = new Workbook(app, this);
            var path = template as string;
            if (!string.IsNullOrEmpty(path) && File.Exists(path)) book.Worksheets[1].LoadText(File.ReadAllText(path));
            books.Add(book);
            return book;
        }

        /// <summary>Opens a tab-separated text file as a workbook. Excel's further arguments are accepted and ignored.</summary>
        public Workbook Open(string fileName, object updateLinks = null, object readOnly = null, object format = null,
            object password = null, object writeResPassword = null, object ignoreReadOnlyRecommended = null,
            object origin = null, object delimiter = null, object editable = null)
        {
            if (!File.Exists(fileName)) throw new COMException("'" + fileName + "' could not be found.");
            var book = new Workbook(app, this) { FullName = Path.GetFullPath(fileName) };
            book.Worksheets[1].LoadText(File.ReadAllText(fileName));
            books.Add(book);
            return book;
        }

        internal void Remove(Workbook book) => books.Remove(book);

        internal void Clear() => books.Clear();

        public IEnumerator GetEnumerator() => books.GetEnumerator();
    }
}
