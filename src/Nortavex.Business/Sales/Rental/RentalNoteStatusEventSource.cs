/*
 * Data carrier for rental-note status events: the note's id and number, its rental object, the
 * responsible employee, and the date the status changed.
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

namespace Nortavex.Business.Sales.Rental
{
    public class RentalNoteStatusEventSource
    {
        public long Id { get; set; }
        public int Number { get; set; }
        public long RentalObjectId { get; set; }
        public long ResponsibleEmployeeId { get; set; }
        /// <summary>
        /// The moment the note's status changed, passed along with the note's identifiers to the
        /// status event handlers.
        /// </summary>
        public DateTime StatusChangeDate { get; set; }
    }
}
