// Stand-in for DevExpress.XtraPivotGrid.PivotGridFieldCollection (no registry serves DevExpress): the fields of a grid; changing it
// recalculates the grid.
using System.Collections.ObjectModel;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridFieldCollection : Collection<PivotGridField>
    {
        private readonly PivotGridControl _owner;

        internal PivotGridFieldCollection(PivotGridControl owner)
        {
            _owner = owner;
        }

        public void AddRange(PivotGridField[] fields)
        {
            _owner.BeginUpdate();
            try
            {
                foreach (var field in fields)
                {
                    Add(field);
                }
            }
            finally
            {
                _owner.EndUpdate();
            }
        }

        protected override void InsertItem(int index, PivotGridField item)
        {
            item.Owner = _owner;
            base.InsertItem(index, item);
            _owner.OnFieldChanged();
        }

        protected override void RemoveItem(int index)
        {
            this[index].Owner = null;
            base.RemoveItem(index);
            _owner.OnFieldChanged();
        }

        protected override void ClearItems()
        {
            foreach (var field in this)
            {
                field.Owner = null;
            }

            base.ClearItems();
            _owner.OnFieldChanged();
        }

        protected override void SetItem(int index, PivotGridField item)
        {
            this[index].Owner = null;
            item.Owner = _owner;
            base.SetItem(index, item);
            _owner.OnFieldChanged();
        }
    }
}
