/*
 * Handles the New, Delete and Open menu commands of the rental pauses grid on a rental note form.
 * Each command first saves the note and then gets the user's input through the pause dialog or a
 * delete prompt. It then unlocks the note, reopens it for write through the portal, and records
 * one pause change in a RentalNotePauseUpdater. The updater is handed to the reopened note, which
 * is saved and closed. Init must run before HandleControlEvent, because every command branch uses
 * the stored note. The return value says whether the event was one of these commands.
 */
using System;
using System.Runtime.CompilerServices;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.Cache;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BusinessSuite;
using Nortavex;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.CustomerServices.Dimensions;
using Nortavex.Business.CustomerServices;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Diagnostics.Extensions;
using CustomerServiceObjects = Nortavex.Business.Constants.CustomerServices.Objects;

namespace Nortavex.Business.Sales.Rental
{
    public class RentalNotePauseController : IRentalNotePauseController
    {
        /// <summary>
        /// Set by Init. A matching command reached before Init throws a NullReferenceException at
        /// the first Save call.
        /// </summary>
        private RentalNote rentalNote;

        public void Init(RentalNote rentalNote)
        {
            this.rentalNote = rentalNote;
        }

        public bool HandleControlEvent(Control sender, ControlEventArg e)
        {
            // Events from any other control are not handled here, so the caller can route them
            // elsewhere.
            if (!string.Equals(sender.Name, "TGRentalPauses", StringComparison.InvariantCultureIgnoreCase))
                return false;

            if (string.Equals(e.Name, "MenuItem.NewItem", StringComparison.InvariantCultureIgnoreCase))
            {
                // The event is marked handled and true is returned even when the save fails or the
                // dialog is cancelled, so the grid's own new-item action never runs.
                e.Handled = true;

                // Pending note edits must be saved first. RentalPause.OnBeforeSave rejects pause
                // changes while the note needs saving. If Save returns false, nothing more
                // happens.
                if (rentalNote.Save())
                {
                    // The variable holds the whole dialog item. Its RentalInterval must be set,
                    // because the dialog's date check throws when the interval is empty.
                    var dateEnd = rentalNote.CreateTypedItem<RentalPauseDialog>(CustomerServiceObjects.RentalPauseDialog.Guid);
                    dateEnd.RentalInterval = rentalNote.RentalInterval;
                    // A new pause is offered with today as its start date.
                    dateEnd.Properties["Runtime_DateStart"].Value = DateTime.Today;
                    if (dateEnd.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                    {
                        // The form's note is unlocked so that the same note can be opened again as
                        // a separate writable item.
                        rentalNote.Unlock();
                        var item = rentalNote.Portal.OpenTypedItem<RentalNote>(rentalNote.ID, CustomerServiceObjects.RentalNote.Id, BusinessItem.OpenStyle.OpenForWrite);
                        try
                        {
                            var pauseUpdate = new RentalNotePauseUpdater(item);
                            // An id of 0 marks a new pause. If the user left the end date blank,
                            // the interval runs to the note's RentInDate, so the saved pause gets
                            // that date as its end.
                            pauseUpdate.Create(new RentalPauseInterval(new DateTimeInterval(dateEnd.StartDate, dateEnd.EndDate ?? item.RentInDate), item.ID, 0));
                            
                            item.UpdateRentalPause(pauseUpdate);
                            item.SaveAndClose();
                        }
                        finally
                        {
                            // Closes the writable item if SaveAndClose did not run, for example
                            // after an exception.
                            BusinessItem.CloseItemIfOpen(item);
                        }
                    }
                }

                return true;
            }

            if (string.Equals(e.Name, "MenuItem.DeleteItem", StringComparison.InvariantCultureIgnoreCase))
            {
                e.Handled = true;

                if (rentalNote.Save())
                {
                    // The pause is deleted only after the user confirms. Yes is passed as the
                    // default answer.
                    if (rentalNote.Ask(YesNoResult.Yes, "BW2ItemDeletePrompt", "BW2ItemDeleteTitle") == YesNoResult.Yes)
                    {
                        // The grid's selected pause id is read before the note is unlocked and
                        // reopened. It identifies the pause to delete.
                        var selectedItemId = sender.SelectedItemID;

                        rentalNote.Unlock();

                        var item = rentalNote.Portal.OpenTypedItem<RentalNote>(rentalNote.ID, CustomerServiceObjects.RentalNote.Id, BusinessItem.OpenStyle.OpenForWrite);
                        try
                        {
                            var pauseUpdate = new RentalNotePauseUpdater(item);
                            // An empty interval together with the pause id is what the updater
                            // treats as a deletion.
                            pauseUpdate.Delete(new RentalPauseInterval(DateTimeInterval.Empty, item.ID, selectedItemId));

                            item.UpdateRentalPause(pauseUpdate);
                            item.SaveAndClose();
                        }
                        finally
                        {
                            BusinessItem.CloseItemIfOpen(item);
                        }
                    }
                }

                return true;
            }

            if (string.Equals(e.Name, "MenuItem.OpenItem", StringComparison.InvariantCultureIgnoreCase))
            {
                e.Handled = true;

                if (rentalNote.Save())
                {
                    // The selected pause id serves both to prefill the dialog and to update that
                    // same pause.
                    var selectedPauseId = sender.SelectedItemID;

                    var dateEnd = rentalNote.CreateTypedItem<RentalPauseDialog>(CustomerServiceObjects.RentalPauseDialog.Guid);
                    dateEnd.RentalInterval = rentalNote.RentalInterval;
                    // The pause is opened read-only only to copy its dates into the dialog. It is
                    // closed right after, before the dialog is shown.
                    var pause = rentalNote.OpenTypedItem<RentalPause>(selectedPauseId, CustomerServiceObjects.RentalPause.Id, BusinessItem.OpenStyle.OpenReadOnly);
                    try
                    {
                        dateEnd.Properties["Runtime_DateStart"].Value = pause.StartDate;
                        // The end date may be null, which leaves the dialog's end field empty.
                        dateEnd.Properties["Runtime_DateEnd"].Value = pause.EndDate;
                    }
                    finally
                    {
                        BusinessItem.CloseItemIfOpen(pause);
                    }

                    if (dateEnd.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                    {
                        rentalNote.Unlock();

                        var item = rentalNote.Portal.OpenTypedItem<RentalNote>(rentalNote.ID, CustomerServiceObjects.RentalNote.Id, BusinessItem.OpenStyle.OpenForWrite);
                        try
                        {
                            var pauseUpdate = new RentalNotePauseUpdater(item);
                            // Same as creation, except that the selected pause id is kept, so the
                            // updater overwrites that existing pause instead of adding a new one.
                            pauseUpdate.Update(new RentalPauseInterval(new DateTimeInterval(dateEnd.StartDate, dateEnd.EndDate ?? item.RentInDate), item.ID, selectedPauseId));

                            item.UpdateRentalPause(pauseUpdate);
                            item.SaveAndClose();
                        }
                        finally
                        {
                            BusinessItem.CloseItemIfOpen(item);
                        }
                    }
                }
                return true;
            }

            // Any other command on the pauses grid is left to the caller.
            return false;
        }
    }
}
