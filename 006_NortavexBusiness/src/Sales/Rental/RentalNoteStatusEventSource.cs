using System;
using System.Runtime.CompilerServices;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Attributes;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.Cache;
using OblaTec.BW2Browser.Configuration;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.DataTypes;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Logging;
using OblaTec.BW2Browser.Server;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Enums;
using Nortavex;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.CustomerServices.Dimensions;
using Nortavex.Business.CustomerServices;
using Nortavex.Business.CustomerServices.ArticleCheque;
using Nortavex.Business.CustomerServices.Courier;
using Nortavex.Business.CustomerServices.Doorman;
using Nortavex.Business.CustomerServices.Electronics;
using Nortavex.Business.CustomerServices.FixedPrice;
using Nortavex.Business.CustomerServices.Forms;
using Nortavex.Business.CustomerServices.Jobs;
using Nortavex.Business.CustomerServices.Magnetic;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Business.CustomerServices.Reporting;
using Nortavex.Business.CustomerServices.Sales;
using Nortavex.Business.CustomerServices.Service;
using Nortavex.Business.CustomerServices.Services.Tasks;
using Nortavex.Business.CustomerServices.Writeoff;
using Nortavex.Business.CustomerWeb.PostalPackage.PickupPoint;
using Nortavex.Extensions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Shared.Windows.BW2Browser;

namespace Nortavex.Business.Sales.Rental
{
    /// <summary>
    /// Data passed to the rental status event hooks about one rental note: its id and number, the
    /// rented object, the responsible employee, and when the status changed.
    /// </summary>
    public class RentalNoteStatusEventSource
    {
        public long Id { get; set; }
        public int Number { get; set; }
        public long RentalObjectId { get; set; }
        public long ResponsibleEmployeeId { get; set; }
        /// <summary>
        /// The moment of the status change, as supplied by the caller of the hooks.
        /// </summary>
        public DateTime StatusChangeDate { get; set; }
    }
}
