// Stand-in for DevExpress.XtraGrid.Columns.LayoutViewColumnCollection (no registry serves
// DevExpress): the columns of a LayoutView, typed as LayoutViewColumn (the view's column
// collection underneath).
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace DevExpress.XtraGrid.Columns
{
    /// <summary>
    /// DevExpress derives this class from GridColumnCollection; here it only wraps the view's
    /// collection and casts, so it is no GridColumnCollection itself.
    /// </summary>
    public class LayoutViewColumnCollection : IEnumerable<LayoutViewColumn>
    {
        private readonly GridColumnCollection columns;

        internal LayoutViewColumnCollection(GridColumnCollection columns)
        {
            this.columns = columns;
        }

        public int Count => columns.Count;

        public LayoutViewColumn this[int index] => (LayoutViewColumn)columns[index];

        public LayoutViewColumn this[string fieldName] => (LayoutViewColumn)columns[fieldName];

        public LayoutViewColumn ColumnByName(string name) => (LayoutViewColumn)columns.ColumnByName(name);

        public LayoutViewColumn AddField(string fieldName) => (LayoutViewColumn)columns.AddField(fieldName);

        public LayoutViewColumn AddVisible(string fieldName) => (LayoutViewColumn)columns.AddVisible(fieldName);

        public void Add(LayoutViewColumn column) => columns.Add(column);

        public void Clear() => columns.Clear();

        public IEnumerator<LayoutViewColumn> GetEnumerator() => columns.Cast<LayoutViewColumn>().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
