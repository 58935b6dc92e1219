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
    /// Data holder for one line of a rental note. It is identified by Id and points at a product
    /// and its variant.
    /// </summary>
    public class RentalNoteItem
    {
        public long Id { get; set; }
        public long ProductId { get; set; }
        public long ProductVariantId { get; set; }
        public decimal Quantity { get; set; }
        /// <summary>
        /// Kept beside Quantity to tell how much of the line has been invoiced. Both are decimal,
        /// so fractional quantities are kept.
        /// </summary>
        public decimal InvoicedQuantity { get; set; }
        /// <summary>
        /// Price and discount are nullable, so callers must handle a missing value separately from
        /// zero.
        /// </summary>
        public decimal? Price { get; set; }
        public decimal? DiscountPercent { get; set; }
    }
}
