/*
 * Holds one pending pause change for a rental note and writes it into a DBScript. Create, Update
 * and Delete each replace the single stored RentalPauseInterval, so only the last call counts.
 * SaveToDBScript chooses what to do from that value. An id of 0 inserts a new RentalPause. An
 * empty interval deletes the pause with that id. Anything else opens the existing pause, checks
 * that it belongs to this note, and overwrites its dates.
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
    public class RentalNotePauseUpdater : IRentalNotePauseUpdater
    {
        private readonly RentalNote rentalNote;

        public RentalNotePauseUpdater(RentalNote rentalNote)
        {
            this.rentalNote = rentalNote;
        }

        public RentalPauseInterval RentalPauseInterval { get; private set; }

        public void SaveToDBScript(DBScript dbs)
        {
            // Create forces the id to 0, so this branch adds a new pause row.
            if (RentalPauseInterval.RentalPauseId == 0)
            {
                var item = rentalNote.CreateTypedItem<RentalPause>(CustomerServiceObjects.RentalPause.Guid);
                try
                {
                    // The new pause is linked through the note's own ID, not through
                    // RentalPauseInterval.RentalNoteId.
                    item.Properties["RentalPause_RentalDocument_ID"].Value = rentalNote.ID;
                    item.Properties["RentalPause_DateStart"].Value = RentalPauseInterval.Interval.Start;
                    item.Properties["RentalPause_DateEnd"].Value = RentalPauseInterval.Interval.End;
                    // The pause is saved into the given script rather than directly, so its write
                    // is part of that script.
                    item.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(item);
                }
            }
            else if (RentalPauseInterval.Interval.IsEmpty)
            {
                var deleteInfo = rentalNote.Portal.CreateDeleteInfo(null);
                deleteInfo.DeleteItem(RentalPauseInterval.RentalPauseId, CustomerServiceObjects.RentalPause.Id);

                // The delete runs into the same script, next to the other changes.
                rentalNote.Portal.PerformDeleteInfo(deleteInfo, dbs);
            }
            else
            {
                var item = rentalNote.OpenTypedItem<RentalPause>(RentalPauseInterval.RentalPauseId, CustomerServiceObjects.RentalPause.Id, default(BusinessItem.OpenStyle));
                try
                {
                    // A pause that belongs to another rental note throws before any date is
                    // changed.
                    if (item.Properties["RentalPause_RentalDocument_ID"].ValueAsInt64 != rentalNote.ID)
                        throw new InvalidOperationException($"Rental pause {RentalPauseInterval.RentalPauseId} belongs to a wrong rental note {RentalPauseInterval.RentalNoteId}");
                        
                    item.Properties["RentalPause_DateStart"].Value = RentalPauseInterval.Interval.Start;
                    item.Properties["RentalPause_DateEnd"].Value = RentalPauseInterval.Interval.End;
                    item.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(item);
                }

            }
        }

        public void Create(RentalPauseInterval pauseInterval)
        {
            // The id is reset to 0 whatever the argument carries, so SaveToDBScript always
            // inserts.
            RentalPauseInterval = new RentalPauseInterval(pauseInterval.Interval, pauseInterval.RentalNoteId, 0);
        }

        public void Update(RentalPauseInterval pauseInterval)
        {
            // Stored as given. An id of 0 here would also take the insert path in SaveToDBScript.
            RentalPauseInterval = pauseInterval;
        }

        public void Delete(RentalPauseInterval pauseInterval)
        {
            // The dates are dropped and the ids are kept. The empty interval is what
            // SaveToDBScript reads as a delete.
            RentalPauseInterval = new RentalPauseInterval(DateTimeInterval.Empty, pauseInterval.RentalNoteId, pauseInterval.RentalPauseId);
        }
    }
}
