// Stand-in for DevExpress.XtraPivotGrid.Data.PivotFilterItemsBase (no registry serves DevExpress): the values a field filter offers,
// each with whether it is shown; Apply hands the hidden values to the field.
using System;
using System.Collections.Generic;
using System.Linq;

namespace DevExpress.XtraPivotGrid.Data
{
    public class PivotFilterItemsBase
    {
        public PivotFilterItemsBase(PivotGridData data, PivotFieldItemBase field)
        {
            Data = data;
            Field = field;
            var table = data.PivotGrid?.GetTable();
            var values = new List<object>();
            if (table != null && table.Columns.Contains(field.Field.FieldName))
            {
                values.AddRange(table.Rows.Cast<System.Data.DataRow>().Select(r => r[field.Field.FieldName]).Distinct());
            }

            foreach (var excluded in field.Field.ExcludedValues.Where(v => !values.Contains(v)))
            {
                values.Add(excluded);
            }

            Values = values;
            Checked = values.Select(v => !field.Field.ExcludedValues.Contains(v)).ToList();
        }

        public PivotGridData Data { get; }

        public PivotFieldItemBase Field { get; }

        public IList<object> Values { get; }

        public IList<bool> Checked { get; }

        public string GetText(int index)
        {
            var value = Values[index];
            return value == DBNull.Value ? string.Empty : Convert.ToString(value);
        }

        public void Apply()
        {
            Field.Field.ExcludedValues.Clear();
            for (var i = 0; i < Values.Count; i++)
            {
                if (!Checked[i])
                {
                    Field.Field.ExcludedValues.Add(Values[i]);
                }
            }

            Data.PivotGrid?.RefreshData();
        }
    }
}
