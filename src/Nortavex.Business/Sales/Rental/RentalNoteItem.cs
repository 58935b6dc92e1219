/*
 * Plain data holder for one rental note line: the product and variant ids, the ordered and
 * invoiced quantities, and an optional price and discount.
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
    public class RentalNoteItem
    {
        public long Id { get; set; }
        public long ProductId { get; set; }
        public long ProductVariantId { get; set; }
        public decimal Quantity { get; set; }
        public decimal InvoicedQuantity { get; set; }
        /// <summary>
        /// Price and DiscountPercent are nullable, so a line can carry no price and no discount,
        /// the same as the optional fields of RentalInvoicingItem.
        /// </summary>
        public decimal? Price { get; set; }
        public decimal? DiscountPercent { get; set; }
    }
}
