/*
 * Syncs rental object statuses with rental pauses in two passes. The first pass changes objects
 * whose in-rent note is paused at the current time. The second pass restores objects whose in-rent
 * note has no current pause. Each pass selects candidates by SQL and reads every row into a list.
 * It then opens each object for write, lets the object set its own new status, logs the old and
 * new status, and saves. A failure on one object is logged and the loop moves on, so the remaining
 * objects are still processed.
 */
using System;
using System.Linq;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.CustomerServices.Dimensions;
using static Nortavex.Business.Constants.Sales.Dimensions;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Business.Sales;
using Nortavex.Diagnostics.Extensions;
using CustomerServiceObjects = Nortavex.Business.Constants.CustomerServices.Objects;

namespace Nortavex.Business.Sales.Rental
{
    public class RentalObjectStatusUpdater : IRentalObjectStatusUpdater
    {
        private static readonly TraceSource trace = new TraceSource("Business.CustomerService");

        /// <summary>
        /// Used to run the queries, to open rental objects for write, and to look up display texts
        /// from its cache for the log.
        /// </summary>
        private readonly Portal portal;

        public RentalObjectStatusUpdater(Portal portal)
        {
            this.portal = portal;
        }

        public void UpdateStatus()
        {
            // The two queries pick in-rent notes with a pause covering the current time and notes
            // without one. At any one moment, a given note matches at most one of the passes.
            UpdateStatusOnPauseStart();
            UpdateStatusOnPauseEnd();
        }

        private void UpdateStatusOnPauseStart()
        {
            // Finds objects whose in-rent note has a pause covering now and whose status is not
            // the free-customer status. Objects with another in-rent note are skipped. BETWEEN
            // includes both ends, and a pause with a null end runs to its rental's return date.
            var sql = $@"SELECT RentalObject_ID, RentalPause_DateStart, COALESCE(RentalPause_DateEnd, RentalDocument_DateIn) AS RentalPause_DateEnd, RentalObject_Status_Dimension_ID, SalesDocument_Number
FROM terpRentalPauses
JOIN terpRentalDocuments ON RentalDocument_ID = RentalPause_RentalDocument_ID AND RentalDocument_RentalStatus_Dimension_ID = {RentalStatusInRent.Id}
JOIN terpSalesDocuments ON SalesDocument_ID = RentalDocument_ID
JOIN terpRentalObjects ON RentalObject_ID = RentalDocument_RentalObject_ID AND RentalObject_Status_Dimension_ID <> {RentalObjectStatusFreeCustomer.Id}
WHERE GETDATE() BETWEEN RentalPause_DateStart AND COALESCE(RentalPause_DateEnd, RentalDocument_DateIn)
AND NOT EXISTS (
  SELECT 1 FROM terpRentalDocuments tSubRentalDocuments
  WHERE tSubRentalDocuments.RentalDocument_ID <> terpRentalDocuments.RentalDocument_ID
  AND tSubRentalDocuments.RentalDocument_RentalStatus_Dimension_ID = {RentalStatusInRent.Id}
  AND tSubRentalDocuments.RentalDocument_RentalObject_ID = terpRentalDocuments.RentalDocument_RentalObject_ID
)";
            // ToList reads the whole result before any object is opened, so changes made in the
            // loop cannot affect the rows being iterated.
            var rentalObjectsToUpdate = portal.GetTable(sql)
                .GetTableRows()
                .Select(r => (RentalObjectId: r.AsInt64("RentalObject_ID"), RentalObjectStatusId: r.AsInt64("RentalObject_Status_Dimension_ID"), PauseStart: r.AsDateTime("RentalPause_DateStart"), PauseEnd: r.AsDateTime("RentalPause_DateEnd"), RentalNoteNumber: r.AsInt32("SalesDocument_Number")))
                .ToList();
            foreach (var rentalObject in rentalObjectsToUpdate)
            {
                // Starts as null so that the finally block closes only an item that was actually
                // opened.
                Business.CustomerServices.Rental.RentalObject item = null;
                try
                {
                    item = portal.OpenTypedItem<Business.CustomerServices.Rental.RentalObject>(rentalObject.RentalObjectId, CustomerServiceObjects.RentalObject.Id, BusinessItem.OpenStyle.OpenForWrite);
                    // The object decides its new status itself. The query only selects which
                    // objects to touch.
                    item.SetStatusOnPauseStart();

                    // The old status comes from the query row and the new one from the item after
                    // the call. The pause dates are shown to the minute.
                    trace.Information($"Changing status of rental object [{portal.Cache.GetItemTextMedium(rentalObject.RentalObjectId)}] from [{portal.Cache.GetItemTextMedium(rentalObject.RentalObjectStatusId)}] to [{portal.Cache.GetItemTextMedium(item.StatusId)}]. Rental note [{rentalObject.RentalNoteNumber}] is paused from [{rentalObject.PauseStart:yyyy-MM-dd HH:mm}] to [{rentalObject.PauseEnd:yyyy-MM-dd HH:mm}]");
                    item.SaveAndClose();
                }
                catch (Exception ex)
                {
                    // The error is traced and the loop continues with the next object.
                    trace.Error(ex, $"Failed to change status of rental object [{portal.Cache.GetItemTextMedium(rentalObject.RentalObjectId)}]");
                }
                finally
                {
                    // Closes the item if SaveAndClose was not reached.
                    BusinessItem.CloseItemIfOpen(item);
                }
            }
        }

        private void UpdateStatusOnPauseEnd()
        {
            // Finds in-rent notes with no pause covering now whose object is not in the rented
            // status, so the status can be set back. A pause with a null end covers now until its
            // rental's return date.
            var sql = $@"SELECT RentalObject_ID, RentalObject_Status_Dimension_ID, SalesDocument_Number
FROM terpRentalDocuments
JOIN terpSalesDocuments ON SalesDocument_ID = RentalDocument_ID
JOIN terpRentalObjects ON RentalObject_ID = RentalDocument_RentalObject_ID AND RentalObject_Status_Dimension_ID <> {RentalObjectStatusRented.Id}
WHERE RentalDocument_RentalStatus_Dimension_ID = {RentalStatusInRent.Id}
AND NOT EXISTS (
 SELECT 1 FROM terpRentalPauses 
 WHERE GETDATE() BETWEEN RentalPause_DateStart AND COALESCE(RentalPause_DateEnd, RentalDocument_DateIn) AND RentalDocument_ID = RentalPause_RentalDocument_ID
)";
            // Unlike the pause-start pass, the row has no pause dates, only the object, its
            // current status and the note number.
            var rentalObjectsToUpdate = portal.GetTable(sql)
                .GetTableRows()
                .Select(r => (RentalObjectId: r.AsInt64("RentalObject_ID"), RentalObjectStatusId: r.AsInt64("RentalObject_Status_Dimension_ID"), RentalNoteNumber: r.AsInt32("SalesDocument_Number")))
                .ToList();
            foreach (var rentalObject in rentalObjectsToUpdate)
            {
                Business.CustomerServices.Rental.RentalObject item = null;
                try
                {
                    item = portal.OpenTypedItem<Business.CustomerServices.Rental.RentalObject>(rentalObject.RentalObjectId, CustomerServiceObjects.RentalObject.Id, BusinessItem.OpenStyle.OpenForWrite);
                    // The object decides the status it returns to once no pause covers the current
                    // time.
                    item.SetStatusOnPauseEnd();

                    // The old status comes from the query and the new one from the item after
                    // SetStatusOnPauseEnd.
                    trace.Information($"Changing status of rental object [{portal.Cache.GetItemTextMedium(rentalObject.RentalObjectId)}] from [{portal.Cache.GetItemTextMedium(rentalObject.RentalObjectStatusId)}] to [{portal.Cache.GetItemTextMedium(item.StatusId)}]. Rental note [{rentalObject.RentalNoteNumber}]");
                    item.SaveAndClose();
                }
                catch (Exception ex)
                {
                    // A failed object is traced and skipped, so the others are still processed.
                    trace.Error(ex, $"Failed to change status of rental object [{portal.Cache.GetItemTextMedium(rentalObject.RentalObjectId)}]");
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(item);
                }
            }
        }
    }
}
