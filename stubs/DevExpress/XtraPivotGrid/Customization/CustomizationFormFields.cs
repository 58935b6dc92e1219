// Stand-in for DevExpress.XtraPivotGrid.Customization.CustomizationFormFields (no registry serves DevExpress): the fields the field list shows.
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.Customization
{
    public class CustomizationFormFields : List<PivotFieldItemBase>
    {
        public CustomizationFormFields(PivotGridData data)
            : base(data.Fields.Select(f => new PivotFieldItemBase(f)))
        {
        }
    }
}
