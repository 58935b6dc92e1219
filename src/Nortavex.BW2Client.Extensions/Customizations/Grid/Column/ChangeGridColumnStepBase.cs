/*
 * Implements the customization-step contract for a change to one column of one grid, with
 * subclasses supplying the change and the completion test. Each public method opens the business
 * object's item, looks up the grid by key in the host and then the column by its id, and closes
 * the item in a finally block. Apply nests the grid's own automatic-customization mode inside the
 * item's. CanApply defaults to checking that the column found by id still has the expected field
 * name, and subclasses may override that check.
 */
using System;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid.Column
{
    public abstract class ChangeGridColumnStepBase : IBusinessObjectCustomizationStep
    {
        protected readonly string gridKey;
        /// <summary>
        /// The column id is used for the lookup; columnName only confirms that the column found by
        /// this id reads the expected field.
        /// </summary>
        protected readonly string gridColumnGuid;
        protected readonly string columnName;

        protected ChangeGridColumnStepBase(long businessObjectId, string gridKey, string gridColumnGuid, string columnName)
        {
            Id = businessObjectId;
            this.gridKey = gridKey;
            this.gridColumnGuid = gridColumnGuid;
            this.columnName = columnName;
        }

        protected abstract void Apply(IUpdatableGridColumnInfo column);

        protected abstract bool IsApplied(IUpdatableGridColumnInfo column);

        #region IBusinessObjectCustomizationStep implementation

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            BusinessItem bi = businessObject.Portal.CreateItem(businessObject.GUID, false);
            try
            {
                // The item's customization mode must be started before the grid is read from the
                // host and before the grid's own mode opens below.
                bi.StartAutomaticCustomization(businessObject);

                IUpdatableGridInfo tg = (IUpdatableGridInfo)bi.Host[gridKey];

                // we have to use Application.Invoke
                // to see the column after modification
                businessObject.Portal.Application.Invoke(
                    new System.Action(
                        () =>
                        {
                            // The grid's mode opens after the item's mode and closes before it, so
                            // it brackets the column change. An exception from Apply skips both
                            // End calls.
                            tg.StartAutomaticCustomizationMode();
                            // The column is not null-checked here, unlike in IsApplied, so
                            // whatever GetColumn returns for an unknown id goes straight to the
                            // subclass Apply.
                            IUpdatableGridColumnInfo tgc = tg.GetColumn(gridColumnGuid);
                            Apply(tgc);
                            tg.EndAutomaticCustomizationMode();
                            bi.EndAutomaticCustomization();
                        }), new object[0]);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(bi);
            }
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            BusinessItem bi = businessObject.Portal.CreateItem(businessObject.GUID, false);
            try
            {
                bi.Show(true);
                if (!(bi.Host[gridKey] is IUpdatableGridInfo tg))
                {
                    return false;
                }

                // The column may be null, and the virtual overload below turns that case into
                // false.
                return CanApply(tg.GetColumn(gridColumnGuid));
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(bi);
            }
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            BusinessItem copiedItem = businessObject.Portal.CreateItem(businessObject.GUID, false);

            try
            {
                copiedItem.Show(true);
                if (!(copiedItem.Host[gridKey] is IUpdatableGridInfo tg))
                {
                    return false;
                }

                IUpdatableGridColumnInfo tgc = tg.GetColumn(gridColumnGuid);
                // An id that the grid does not resolve counts as not applied instead of reaching
                // the subclass test.
                if (tgc == null)
                {
                    return false;
                }

                return IsApplied(tgc);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(copiedItem);
            }
        }

        #endregion

        /// <summary>
        /// If column is null, the ?. chain yields null and == true maps that to false. Otherwise
        /// the field name is compared with columnName, ignoring case under the invariant culture.
        /// </summary>
        protected virtual bool CanApply(IUpdatableGridColumnInfo column)
        {
            return column?.FieldName.EmptyOrEqual(columnName, StringComparison.InvariantCultureIgnoreCase) == true;
        }
    }
}
