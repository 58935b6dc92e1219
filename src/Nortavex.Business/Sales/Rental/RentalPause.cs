/*
 * Business item for one rental pause. It exposes the pause's rental note id, start date and
 * optional end date. Before a save it requires a saved, in-rent RentalNote as parent and a start
 * date earlier than the end. It then passes the pause to IRentalIntervalValidator for further
 * checks. A normal delete loads the pause and its note, runs the same validator, and only then
 * lets the base deletion proceed. Unchecked and hard deletes skip validation.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.Cache;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.CustomerServices.Dimensions;
using static Nortavex.Business.Constants.Sales.Dimensions;
using Nortavex.Business.CustomerServices;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Sales.Rental
{
    public class RentalPause : BusinessSuiteBase
    {
        public long RentalNoteId => this.Properties["RentalPause_RentalDocument_ID"].ValueAsInt64;

        public DateTime StartDate => Properties["RentalPause_DateStart"].ValueAsDateTime;

        /// <summary>
        /// Null when the pause has no end date of its own. The checks then use the note's return
        /// date (RentInDate) as the end.
        /// </summary>
        public DateTime? EndDate => Properties["RentalPause_DateEnd"].ValueAsNullableDateTime;

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            var rentalNote = Parent as RentalNote;
            if (rentalNote == null)
                throw new InvalidOperationException("Rental pause can be modified only in the context of rental note");
            if (rentalNote.NeedsSave())
                throw new InvalidOperationException("Rental note should be saved before rental pauses can be changed");

            if (rentalNote.RentalStatusId != RentalStatusInRent.Id)
                throw new LocalizableException("RentalPauseCanBeUpdatedForRentalNotesInRent");

            // The start must be strictly earlier than the end. With no end date, a start equal to
            // or after the note's RentInDate is rejected.
            if (StartDate >= (EndDate ?? rentalNote.RentInDate))
            {
                var prop = Properties["RentalPause_DateStart"];
                // The error is tied to the start date property and its control, so the form can
                // point at that field.
                throw new BW2InvalidDataException(prop, prop.FindControl(), null, GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"));
            }

            // The validator gets the note, its rental object, the note's rental interval, this
            // pause's ID and its dates.
            ContainerFactory.GetItem<IRentalIntervalValidator>().AssertRentalPauseInterval(RentalNoteId, rentalNote.RentalObjectId, rentalNote.RentalInterval, ID, StartDate, EndDate);
        }

        public static void OnDeleteItem(Int64 ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
        {
            // Unchecked and hard deletes go straight to the base deletion without any validation.
            if (DeleteInfo.IsDeletingUnchecked || DeleteInfo.HardDelete)
            {
                ReflectionInfo.InvokeBaseClass();
                return;
            }

            // COALESCE gives an open-ended pause the note's return date as its end.
            var sql = $@"SELECT RentalPause_RentalDocument_ID, RentalDocument_DateOut, RentalDocument_DateIn, RentalDocument_RentalObject_ID
, RentalPause_DateStart, COALESCE(RentalPause_DateEnd, RentalDocument_DateIn) AS RentalPause_DateEnd
FROM terpRentalPauses
JOIN terpRentalDocuments ON RentalDocument_ID = RentalPause_RentalDocument_ID
WHERE RentalPause_ID = {ItemID}";
            var row = DeleteInfo.Portal.GetTableNoCacheUpdate(sql)
                .GetTableRows()
                .Select(r => (RentalNoteId: r.AsInt64("RentalPause_RentalDocument_ID"), RentalObjectId: r.AsInt64("RentalDocument_RentalObject_ID"), RentalDocumentDateOut: r.AsDateTime("RentalDocument_DateOut"), RentalDocumentDateIn: r.AsDateTime("RentalDocument_DateIn"), RentalPauseDateStart: r.AsDateTime("RentalPause_DateStart"), RentalPauseDateEnd: r.AsDateTime("RentalPause_DateEnd")))
                .Single();
            // The note's out and in dates form the rental interval that is passed to the
            // validator.
            ContainerFactory.GetItem<IRentalIntervalValidator>().AssertRentalPauseInterval(row.RentalNoteId, row.RentalObjectId, new DateTimeInterval(row.RentalDocumentDateOut, row.RentalDocumentDateIn), ItemID, row.RentalPauseDateStart, row.RentalPauseDateStart);

            // The base deletion runs only after the validator returns without throwing.
            ReflectionInfo.InvokeBaseClass();
        }
    }
}
