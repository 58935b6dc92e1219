/*
 * Adds a column with a given field name and GUID to a grid on a business item's form. Each method
 * opens a fresh instance of the same item, works on the grid hosted under gridKey, and closes that
 * instance in a finally block. Apply performs the grid change inside the application's Invoke
 * call, between start and end calls of automatic customization for both the item and the grid.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid.Column {
    public class AddGridColumnStep:IBusinessObjectCustomizationStep {
        private readonly string gridKey;
        private readonly string columnName;
        private readonly string gridColumnGuid;

        public long Id { get; }

        public AddGridColumnStep(long businessObjectId, string gridKey, string gridColumnGuid, string columnName) {
            Id = businessObjectId;
            this.gridKey = gridKey;
            this.columnName = columnName;
            this.gridColumnGuid = gridColumnGuid;
        }

        public void Apply(BusinessObjectBase businessObject) {
            var bi = (BusinessItem)businessObject;
            // A second instance of the same item is opened, and the grid is changed through it
            // rather than through bi.
            var newBi = bi.Portal.CreateItem(bi.GUID, false);
                       
            try {
                newBi.StartAutomaticCustomization(bi);

                // A hard cast here throws if the host entry is not an updatable grid. CanApply
                // returns false in that case instead.
                var tg = (IUpdatableGridInfo)newBi.Host[gridKey];
                
                // Order matters: grid customization is started, the column is added and grid
                // customization is ended, and only then does the item's customization started
                // above end.
                System.Action action = () => {
                    tg.StartAutomaticCustomizationMode();
                    tg.AddColumn(columnName,gridColumnGuid);
                    tg.EndAutomaticCustomizationMode();
                    newBi.EndAutomaticCustomization();                    
                };
                bi.Portal.Application.Invoke(action, null);                
            } finally {
                // The extra instance is closed even when Invoke or the cast throws.
                BusinessItem.CloseItemIfOpen(newBi);
            }
        }
        
        public bool CanApply(BusinessObjectBase businessObject) {
            var bi = (BusinessItem)businessObject;
            var newBi = bi.Portal.CreateItem(bi.GUID, false);

            try {
                newBi.Show(true);
                
                if (!(newBi.Host[gridKey] is IUpdatableGridInfo tg))
                    return false;

                // The step applies only when the grid has no column with this GUID yet.
                return tg.GetColumn(gridColumnGuid) == null;
            }
            finally{
                BusinessItem.CloseItemIfOpen(newBi);
            }
        }

        public bool IsApplied(BusinessObjectBase businessObject) {
            var bi = (BusinessItem)businessObject;
            var newBi = bi.Portal.CreateItem(bi.GUID, false);
            
            try {
                newBi.Show(true);
            
                if (!(newBi.Host[gridKey] is IUpdatableGridInfo tg))
                    return false;

                IUpdatableGridColumnInfo gridColumn = tg.GetColumn(gridColumnGuid);

                if (gridColumn == null)
                    return false;

                // Applied when a column with this GUID exists and is bound to columnName; the
                // names are compared ordinally and case-sensitively.
                return string.Equals(gridColumn.FieldName, columnName);
            } finally {
                BusinessItem.CloseItemIfOpen(newBi);
            }
        }

        public override string ToString() {
            return $"Add column [{columnName}]({gridColumnGuid}) to grid [{gridKey}]";
        }
    }
}
