/*
 * Implements the customization-step contract for a change to a single grid, while subclasses
 * supply the change itself, the precondition and the completion test on the grid info. Each public
 * method opens the business object's item through its portal, finds the grid by key in the item's
 * host, passes it to the matching abstract method, and closes the item in a finally block. Apply
 * brackets the change with Start/EndAutomaticCustomization on the item, whereas the two checks
 * only show the item before reading it.
 */
using System;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid
{
    public abstract class ChangeGridStepBase : IBusinessObjectCustomizationStep
    {
        /// <summary>
        /// Key of the grid inside the item's host, used by every public method to find the grid.
        /// </summary>
        protected readonly string gridKey;

        protected ChangeGridStepBase(long businessObjectId, string gridKey)
        {
            Id = businessObjectId;
            this.gridKey = gridKey;
        }

        protected abstract void Apply(IUpdatableGridInfo tg);
        protected abstract bool CanApply(IUpdatableGridInfo tg);
        protected abstract bool IsApplied(IUpdatableGridInfo tg);

        #region IBusinessObjectCustomizationStep implementation

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            BusinessItem bi = businessObject.Portal.CreateItem(businessObject.GUID, false);
            try
            {
                bi.StartAutomaticCustomization(businessObject);
                // This is a hard cast, so a host entry that is not an IUpdatableGridInfo throws
                // InvalidCastException here, while CanApply and IsApplied return false for the
                // same entry. A null entry passes the cast as null.
                IUpdatableGridInfo tg = (IUpdatableGridInfo)bi.Host[gridKey];
                // we have to use Application.Invoke to see the column after modification
                businessObject.Portal.Application.Invoke(
                    new System.Action(
                        () =>
                        {
                            // EndAutomaticCustomization runs in the same delegate, right after the
                            // subclass change. If Apply throws, that call is skipped, but the
                            // finally block still closes the item.
                            Apply(tg);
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
                // The item is shown before its host is read, whereas Apply starts automatic
                // customization at this point.
                bi.Show(true);
                // The pattern match also rejects a null entry, so a missing grid gives false
                // instead of an exception.
                if (!(bi.Host[gridKey] is IUpdatableGridInfo tg))
                {
                    return false;
                }
                return CanApply(tg);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(bi);
            }
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // Same open, show, inspect and close sequence as CanApply; only the abstract test
            // differs.
            BusinessItem copiedItem = businessObject.Portal.CreateItem(businessObject.GUID, false);

            try
            {
                copiedItem.Show(true);
                if (!(copiedItem.Host[gridKey] is IUpdatableGridInfo tg))
                {
                    return false;
                }
                return IsApplied(tg);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(copiedItem);
            }
        }

        #endregion
    }
}
