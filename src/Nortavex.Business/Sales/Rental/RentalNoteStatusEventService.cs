/*
 * Implements the rental-note status events for a note that starts or finishes renting. Both
 * handlers have empty bodies, so they add nothing to the script and ignore the event data.
 */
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
    public class RentalNoteStatusEventService : IRentalNoteStatusEventService
    {
        /// <summary>
        /// Receives the save script and the note's details. Because the body is empty, nothing is
        /// written when a rent finishes.
        /// </summary>
        public void OnRentFinishedToDBScript(DBScript dbs, RentalNoteStatusEventSource source)
        {
        }

        public void OnRentStartedToDBScript(DBScript dbs, RentalNoteStatusEventSource source)
        {
        }
    }
}
