// Stand-in for DevExpress.XtraLayout.OptionsTableLayoutGroup (no registry serves DevExpress): the
// rows and columns of a table group; a new table has two of each.
using System;

namespace DevExpress.XtraLayout
{
    public class OptionsTableLayoutGroup
    {
        private readonly LayoutControlGroup owner;
        private readonly Action changed;

        internal OptionsTableLayoutGroup(LayoutControlGroup owner)
        {
            this.owner = owner;
            changed = owner.Relayout;
            AddRow();
            AddRow();
            AddColumn();
            AddColumn();
        }

        public RowDefinitions RowDefinitions { get; } = new RowDefinitions();

        public ColumnDefinitions ColumnDefinitions { get; } = new ColumnDefinitions();

        public int RowCount => RowDefinitions.Count;

        public int ColumnCount => ColumnDefinitions.Count;

        public RowDefinition AddRow()
        {
            var row = new RowDefinition { Changed = changed };
            RowDefinitions.Add(row);
            changed();
            return row;
        }

        public ColumnDefinition AddColumn()
        {
            var column = new ColumnDefinition { Changed = changed };
            ColumnDefinitions.Add(column);
            changed();
            return column;
        }

        /// <summary>
        /// Removes a row; with <paramref name="removeItems"/> the items in it leave the group too.
        /// </summary>
        public void RemoveRowAt(int index, bool removeItems)
        {
            if (removeItems)
            {
                owner.RemoveItemsInRow(index);
            }

            RowDefinitions.RemoveAt(index);
            changed();
        }
    }
}
