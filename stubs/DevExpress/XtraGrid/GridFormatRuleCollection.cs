// Stand-in for DevExpress.XtraGrid.GridFormatRuleCollection (no registry serves DevExpress): the
// conditional formats of a view, found by name.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace DevExpress.XtraGrid
{
    public class GridFormatRuleCollection : Collection<GridFormatRule>
    {
        public GridFormatRule this[string name] => this.FirstOrDefault(r => r.Name == name);

        public void AddRange(IEnumerable<GridFormatRule> rules)
        {
            foreach (var rule in rules.ToList())
            {
                Add(rule);
            }
        }
    }
}
