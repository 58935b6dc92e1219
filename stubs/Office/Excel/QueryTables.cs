// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace OfficeStandIn.Excel
{
    /// <summary>
    /// Holds a sheet's text imports: Add keeps each one, Refresh copies its file's tab-separated
    /// lines into the sheet from the destination cell, and Delete drops it from the collection.
    /// </summary>
    [ComVisible(true)]
    public class QueryTables : IEnumerable
    {
        private readonly Worksheet sheet;
        private readonly List<QueryTable> tables = new List<QueryTable>();

        internal QueryTables(Worksheet sheet) => this.sheet = sheet;

        public int Count => tables.Count;

        /// <summary>A text import ("TEXT;" + file) into the sheet at destination.</summary>
        public QueryTable Add(object connection, object destination, object sql = null)
        {
            // Unlike Excel, which takes other connection kinds, a connection that is not a string
            // throws here, and sql is ignored.
            var q = new QueryTable(this, (string)connection, (Range)destination);
            tables.Add(q);
            return q;
        }

        internal void Remove(QueryTable q) => tables.Remove(q);

        public IEnumerator GetEnumerator() => new List<QueryTable>(tables).GetEnumerator();
    }

    /// <summary>
    /// A tab-separated text import. Refresh reads the file into the sheet; the many import
    /// settings Excel offers are kept but only the tab delimiter is understood.
    /// </summary>
    [ComVisible(true)]
    public class QueryTable
    {
        private readonly QueryTables owner;
        private readonly string connection;
        private readonly Range destination;

        internal QueryTable(QueryTables owner, string connection, Range destination)
        {
            this.owner = owner;
            this.connection = connection;
            this.destination = destination;
        }

        public string Name { get; set; }
        public bool FieldNames { get; set; }
        public bool RowNumbers { get; set; }
        public bool FillAdjacentFormulas { get; set; }
        public bool PreserveFormatting { get; set; }
        public bool RefreshOnFileOpen { get; set; }
        public object RefreshStyle { get; set; }
        public bool SavePassword { get; set; }
        public bool SaveData { get; set; }
        public bool AdjustColumnWidth { get; set; }
        public object RefreshPeriod { get; set; }
        public bool TextFilePromptOnRefresh { get; set; }
        public object TextFilePlatform { get; set; }
        public object TextFileStartRow { get; set; }
        public object TextFileParseType { get; set; }
        public object TextFileTextQualifier { get; set; }
        public bool TextFileConsecutiveDelimiter { get; set; }
        public bool TextFileTabDelimiter { get; set; }
        public bool TextFileSemicolonDelimiter { get; set; }
        public bool TextFileCommaDelimiter { get; set; }
        public bool TextFileSpaceDelimiter { get; set; }
        public object TextFileColumnDataTypes { get; set; }

        public bool Refresh(object backgroundQuery = null)
        {
            var file = connection.StartsWith("TEXT;", System.StringComparison.OrdinalIgnoreCase) ? connection.Substring(5) : connection;
            destination.Worksheet.LoadText(File.ReadAllText(file), destination.Row, destination.Column);
            return true;
        }

        public void Delete() => owner.Remove(this);
    }
}
