/*
 * Value object for one invoicing line: an item type, a quantity, and an optional price and
 * discount. Equality compares all four fields. The hash depends only on those fields and the
 * runtime type, so items that compare equal through Equals(RentalInvoicingItem) hash alike.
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
    public class RentalInvoicingItem : System.IEquatable<RentalInvoicingItem>
    {
        public int ItemType { get; set; }
        public decimal Quantity { get; set; }
        public decimal? Price { get; set; }
        public decimal? DiscountPercent { get; set; }

        /// <summary>
        /// A null argument yields false. The nullable Price and DiscountPercent match when both are
        /// null, and null never matches a value. Decimal equality is numeric, so 1.0m equals 1.00m.
        /// </summary>
        public bool Equals(RentalInvoicingItem other)
        {
            return other != null
                   && ItemType == other.ItemType
                   && Quantity == other.Quantity
                   && Price == other.Price
                   && DiscountPercent == other.DiscountPercent;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as RentalInvoicingItem);
        }

        public override int GetHashCode()
        {
            // The field hashes are combined with XOR. A null Price or DiscountPercent is skipped,
            // so it adds nothing to the hash. Decimal hashing follows numeric equality, so 1.0m
            // and 1.00m give the same value.
            int itemHashCode = GetType().GetHashCode() ^ ItemType.GetHashCode() ^ Quantity.GetHashCode();
            if (Price.HasValue)
                itemHashCode ^= Price.Value.GetHashCode();
            if (DiscountPercent.HasValue)
                itemHashCode ^= DiscountPercent.Value.GetHashCode();
            return itemHashCode;
        }
    }
}
