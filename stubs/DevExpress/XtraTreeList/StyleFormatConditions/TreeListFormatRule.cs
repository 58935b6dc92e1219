// Stand-in for DevExpress.XtraTreeList.StyleFormatConditions.TreeListFormatRule and its collection
// (no registry serves DevExpress): conditional formats of a TreeList, found by name.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using DevExpress.XtraEditors;
using DevExpress.XtraTreeList.Columns;

namespace DevExpress.XtraTreeList.StyleFormatConditions
{
    public class TreeListFormatRule
    {
        public string Name { get; set; }

        public TreeListColumn Column { get; set; }

        /// <summary>
        /// Ignored here: a fitting rule colours the whole node, whereas DevExpress colours only
        /// Column's cells unless ApplyToRow is set.
        /// </summary>
        public bool ApplyToRow { get; set; }

        public bool Enabled { get; set; } = true;

        public FormatConditionRuleBase Rule { get; set; }
    }

    public class TreeListFormatRuleCollection : Collection<TreeListFormatRule>
    {
        public TreeListFormatRule this[string name] => this.FirstOrDefault(r => r.Name == name);

        public void AddRange(IEnumerable<TreeListFormatRule> rules)
        {
            foreach (var rule in rules.ToList())
            {
                Add(rule);
            }
        }
    }
}
