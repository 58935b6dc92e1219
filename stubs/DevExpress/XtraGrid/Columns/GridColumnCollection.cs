// Stand-in for DevExpress.XtraGrid.Columns.GridColumnCollection (no registry serves DevExpress):
// the columns of a view, found by field name or name; a change shows in the view's grid.
using System.Collections.ObjectModel;
using System.Linq;
using DevExpress.XtraGrid.Views.Base;

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumnCollection : Collection<GridColumn>
    {
        internal GridColumnCollection(ColumnView view)
        {
            View = view;
        }

        public ColumnView View { get; }

        public GridColumn this[string fieldName] => ColumnByFieldName(fieldName);

        public GridColumn ColumnByFieldName(string fieldName) => this.FirstOrDefault(c => c.FieldName == fieldName);

        public GridColumn ColumnByName(string name) => this.FirstOrDefault(c => c.Name == name);

        /// <summary>A new hidden column bound to the field.</summary>
        public GridColumn AddField(string fieldName)
        {
            var column = View.CreateColumn();
            column.FieldName = fieldName;
            column.Name = "col" + fieldName;
            column.Caption = fieldName;
            Add(column);
            return column;
        }

        public GridColumn AddVisible(string fieldName)
        {
            var column = AddField(fieldName);
            column.Visible = true;
            return column;
        }

        public void AddRange(GridColumn[] columns)
        {
            foreach (var column in columns)
            {
                Add(column);
            }
        }

        protected override void InsertItem(int index, GridColumn item)
        {
            item.View = View;
            // This is the count at insertion, wherever the column goes, and it is not renumbered
            // on removal; in DevExpress AbsoluteIndex is the column's place in the collection.
            item.AbsoluteIndex = Count;
            base.InsertItem(index, item);
            View.OnColumnsChanged();
        }

        protected override void RemoveItem(int index)
        {
            this[index].View = null;
            base.RemoveItem(index);
            View.OnColumnsChanged();
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            View.OnColumnsChanged();
        }
    }
}
