/*
 * Tracks a rental object's status through a fixed table of allowed status moves and creates dated
 * state records for it. Each public SetStatusOn method checks the current in-memory status against
 * the table and then writes the new status without saving it. OnBeforeSave later checks the status
 * as loaded against the status being saved, and checks that the rent type's unit matches the
 * product's unit. New state records are seeded from the newest existing record, edited in a wizard
 * dialog and returned unsaved to the caller; the new-item menu of the TGStates control uses this
 * to add a CheckUp state.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite;
using Nortavex;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using System;
using System.Diagnostics;
using System.Linq;

namespace Nortavex.Business.CustomerServices.Rental
{
    public class RentalObject : BusinessSuiteBase
    {
        /// <summary>
        /// Used only to log a rejected status move during save.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Business.CustomerService");

        /// <summary>
        /// Linear scan of the pair table; pairs are directed, so Available to Rented being allowed
        /// says nothing about Rented to Available, which is absent. No pair has equal ends, so
        /// asking to move to the status the object already has is always rejected.
        /// </summary>
        private static bool IsStatusTransitionAllowed(long sourceStatusId, long targetStatusId)
        {
            return AllowedStatusTransitions.Any(x => x.Item1 == sourceStatusId && x.Item2 == targetStatusId);
        }

        /// <summary>
        /// Thirteen (from, to) pairs. InRepair leads only to Available, and Available can be
        /// reached from InRepair, InPreparation and the after-purchase status.
        /// </summary>
        private static readonly (long, long)[] AllowedStatusTransitions = new[]
            {(Constants.CustomerServices.Dimensions.RentalObjectStatusAfterPurchaseOrBeforeSaleModification.Id,
                Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusInRepair.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusAfterPurchaseOrBeforeSaleModification.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusInRepair.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id),
                (Constants.CustomerServices.Dimensions.RentalObjectStatusInRepair.Id,
                    Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id)
        };

        /// <summary>
        /// The setter is private, so code outside this class changes the status only through the
        /// SetStatusOn methods, each of which checks the table first.
        /// </summary>
        public long StatusId
        {
            get 
            {
                return this.Properties["RentalObject_Status_Dimension_ID"].ValueAsInt64;
            }
            private set 
            {
                // Only the current value is written here; the save check reads the property's
                // OriginalValue and HasChanged to find the move being saved.
                this.Properties["RentalObject_Status_Dimension_ID"].ManagedValue = value;
            }

        }

        public long RentTypeId
        {
            get 
            {
                return this.Properties["RentalObject_RentType_Dimension_ID"].ValueAsInt64;
            }
        }

        public long MaintenanceObjectId 
        {
            get 
            {
                return this.Properties["RentalObject_MaintenanceObject_ID"].ValueAsInt64;
            }
        }
        
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            // Create a new State after the currently loaded state
            if (string.Equals(sender.Name, "TGStates", StringComparison.InvariantCultureIgnoreCase) &&
                string.Equals(e.Name, "MenuItem.NewItem"))
            {
                // Set before the save check, so it stays set on the early return below as well.
                e.Handled = true;
                // The new state record stores this object's ID, so an unsaved object cannot get
                // one.
                if (!EnsureObjectIsSaved())
                    return;
                var newState = CreateRentalObjectState(RentalObjectStateType.CheckUp);
                // Null means the wizard was cancelled and there is nothing to save.
                newState?.SaveAndClose();
            }

            // Reached for every other control and event, but skipped when the save check above
            // fails.
            base.OnControlEvent(sender, e);
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            // The two checks run whatever Cancel holds after the base call; they reject a save by
            // throwing, not by setting Cancel.
            base.OnBeforeSave(ref Cancel);
            AssertRentTypeUnit();
            AssertStatusTransition();
        }

        private void AssertRentTypeUnit()
        {
            // Both stay 0 if a lookup does not fill them, because the Try results are not checked;
            // with both lookups unfilled the values are equal and the check passes.
            long rentTypeUnit = 0;
            long productUnit = 0;

            this.Portal.Cache.TryGetItemID(this.RentTypeId, "[{Dimension_Custom1_Item_ID}]", ref rentTypeUnit);

            this.Portal.Cache.TryGetItemID(this.Properties["RentalObject_Product_ID"].ValueAsInt64, 
                "[{Product_Unit_ID}]", ref productUnit);

            // For example, a rent type unit of 5 against a product unit of 7 cancels the save.
            if (rentTypeUnit != productUnit)
                throw new BW2CancelledException("RentalObjectWrongUnit", null);
        }

        protected virtual void AssertStatusTransition()
        {
            var statusProperty = this.Properties["RentalObject_Status_Dimension_ID"];

            // An ID of 0 marks an object not yet stored; it must start as Available and skips the
            // transition table.
            if (this.ID == 0)
            {
                if (statusProperty.ValueAsInt64 != Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id)
                {
                    throw new BW2CancelledException("Wrong status for new rental object " + 
                        this.Portal.Cache.GetItemTextMedium(statusProperty.ValueAsInt64) + 
                        ". Expecting " + this.Portal.Cache.GetItemTextMedium(Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id), null);
                }
                return;
            }

            // An unchanged status skips the table, so other edits can be saved in any status.
            if (statusProperty.HasChanged)
            {
                // The move checked is from the status as loaded, not from the previous setter
                // call. Calling SetStatusOnRentFinish (Rented to InPreparation) and then
                // SetStatusOnRepairComplete (InPreparation to Available) passes both calls, but
                // the save then checks Rented to Available, which is not in the table, and throws.
                var oldStatusId = Convert.ToInt64(statusProperty.OriginalValue);
                var newStatusId = statusProperty.ValueAsInt64;
                if (!IsStatusTransitionAllowed(oldStatusId, newStatusId))
                {
                    trace.Error1("Transition from status " + Portal.Cache.GetItemTextMedium(oldStatusId) + " to (" + Portal.Cache.GetItemTextMedium(newStatusId) + " not allowed");

                    var e = new LocalizableException("RentalObjectWrongState", "Rental object [{id:medium}] is in the wrong status");
                    // Fills the id placeholder in the message with this object's ID.
                    e.LocalizableMessage.SetId("id", this.ID);
                    throw e;
                }
            }
        }

        protected virtual void AssertTargetStatusAllowed(long targetStatusId)
        {
            // Checks against the current in-memory status, which may already differ from the
            // loaded one.
            if (!IsStatusTransitionAllowed(this.StatusId, targetStatusId))
            {
                var e = new LocalizableException("RentalObjectWrongState", "Rental object [{id:medium}] is in the wrong status");
                e.LocalizableMessage.SetId("id", this.ID);
                throw e;
            }
        }

        /// <summary>
        /// Expecting to be available for rent. If not, will not change the status.
        /// </summary>
        public virtual void SetStatusOnRentStart()
        {
            // Throws before assigning, so a rejected call leaves StatusId unchanged; nothing is
            // saved here.
            AssertTargetStatusAllowed(Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id);
            this.StatusId = Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id;
        }

        /// <summary>
        /// Expecting to be Rented. If not, will not change the status.
        /// </summary>
        public virtual void SetStatusOnRentFinish()
        {
            AssertTargetStatusAllowed(Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id);
            this.StatusId = Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id;
        }

        /// <summary>
        /// Undoes SetStatusOnRentFinish through the InPreparation to Rented pair.
        /// </summary>
        public virtual void SetStatusOnUndoRentFinish()
        {
            AssertTargetStatusAllowed(Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id);
            this.StatusId = Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id;
        }

        /// <summary>
        /// Expecting to be in status Rented
        /// </summary>
        public virtual void SetStatusOnPauseStart()
        {
            AssertTargetStatusAllowed(Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id);
            this.StatusId = Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id;
        }

        /// <summary>
        /// Expecting to be free of customer
        /// </summary>
        public virtual void SetStatusOnPauseEnd()
        {
            AssertTargetStatusAllowed(Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id);
            this.StatusId = Constants.CustomerServices.Dimensions.RentalObjectStatusRented.Id;
        }

        public virtual void SetStatusOnRepair()
        {
            // Only Available and InPreparation have a pair leading to InRepair.
            AssertTargetStatusAllowed(Constants.CustomerServices.Dimensions.RentalObjectStatusInRepair.Id);
            this.StatusId = Constants.CustomerServices.Dimensions.RentalObjectStatusInRepair.Id;
        }

        /// <summary>
        /// Expecting to be In Repair
        /// </summary>
        public virtual void SetStatusOnRepairComplete()
        {
            AssertTargetStatusAllowed(Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id);
            this.StatusId = Constants.CustomerServices.Dimensions.RentalObjectStatusAvailable.Id;
        }

        /// <summary>
        /// Creates the RentalObjectState belonging to a rent start, applying the dialogs of the RentalObjectStateWizard
        /// </summary>
        /// <returns>
        /// The RentalObjectState if the RentalObjectStateWizard finishes with ok, or
        /// null it the RentalObjectStateWizard finishes with cancel.
        /// </returns>
        public virtual RentalObjectState CreateRentalObjectStateOnRentStart()
        {
            return CreateRentalObjectState(RentalObjectStateType.RentingOut);
        }

        /// <summary>
        /// Creates the RentalObjectState belonging to a rent end, applying the dialogs of the RentalObjectStateWizard
        /// </summary>
        /// <returns>
        /// The RentalObjectState if the RentalObjectStateWizard finishes with ok, or
        /// null it the RentalObjectStateWizard finishes with cancel.
        /// </returns>
        public virtual RentalObjectState CreateRentalObjectStateOnRentEnd()
        {
            return CreateRentalObjectState(RentalObjectStateType.RentingIn);
        }

        /// <summary>
        /// Returns null when no state record exists for this object.
        /// </summary>
        public virtual RentalObjectState GetLastRentalObjectState()
        {
            var rentalObjectStateId = GetLastRentalObjectStateId();
            if (rentalObjectStateId != 0)
            {
                return OpenTypedItem<RentalObjectState>(rentalObjectStateId);
            }

            return null;
        }

        /// <summary>
        /// Returns an unsaved record, or null when the wizard is cancelled.
        /// </summary>
        protected RentalObjectState CreateRentalObjectState(RentalObjectStateType stateType)
        {
            // Create the rental object state to be edited
            RentalObjectState rentalObjectState = CreateTypedItem<RentalObjectState>(Constants.CustomerServices.Objects.RentalObjectState.Guid, false);

            // Fill with data from the last RentalObjectState if exists.
            var lastRoStateId = GetLastRentalObjectStateId();
            // 0 means no earlier record, so the new one starts empty.
            if (lastRoStateId != 0)
            {
                var lastRoState = OpenTypedItem<RentalObjectState>(lastRoStateId);
                try
                {
                    rentalObjectState.CopyFrom(lastRoState);
                }
                finally
                {
                    // Runs even if CopyFrom throws, so the opened earlier record is always closed.
                    BusinessItem.CloseItemIfOpen(lastRoState);
                }
            }

            // Fill in data from this object
            rentalObjectState.Properties["RentalObjectState_RentalObject_ID"].Value = this.ID;

            // These three overwrite what was copied from the earlier record: the new type, the
            // current time and no rental note.
            rentalObjectState.StateType = stateType;
            rentalObjectState.StateDate = DateTime.Now;
            rentalObjectState.RentalNoteId = null;

            // Show the RentalObjectState custom form (wizard)
            RentalObjectStateWizard wizard = CreateTypedItem<RentalObjectStateWizard>(Constants.CustomerServices.Objects.RentalObjectStateWizard.Guid, false);
            try
            {
                wizard.CopyFromRentalObjectState(rentalObjectState);
                // On cancel the wizard's edits are not copied back.
                if (wizard.ShowDialog() != BusinessItem.BW2DialogResult.OK)
                    return null;
                wizard.CopyToRentalObjectState(rentalObjectState);
            }
            finally
            {
                // Closes the wizard on every path, including the cancel return.
                BusinessItem.CloseItemIfOpen(wizard);
            }

            return rentalObjectState;
        }

        private long GetLastRentalObjectStateId()
        {
            string sql = string.Format(@"SELECT TOP 1 RentalObjectState_ID 
FROM terpRentalObjectsStates
WHERE RentalObjectState_RentalObject_ID = {0}
ORDER BY RentalObjectState_Date DESC", ID);

            // Callers treat 0 as no record. The newest record is chosen by date, and the order
            // among records with equal dates is not defined.
            return Convert.ToInt64(GetSQLValue(sql));
        }

    }
}
