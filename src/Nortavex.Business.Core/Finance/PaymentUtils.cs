/*
 * Works out the amount to pay for a document, taking a cash discount only for purchase invoices
 * paid at least a full day before their discount date, and returns amount, discount and discount
 * date together.
 */
using System;

namespace Nortavex.Business.Finance
{
    public static class PaymentUtils
    {
        public class AmountWithDiscount
        {
            public decimal Amount;
            public decimal Discount;
            public DateTime DiscountDate;
        }
        
        public static AmountWithDiscount GetAmountWithDiscount(long Document_BOID, System.DateTime Document_DiscountDate, decimal AmountTotal, decimal DiscountPercent,
                                                      decimal CurrMod, System.DateTime PaymentDate)
        {
            AmountWithDiscount r = new AmountWithDiscount();
            if (Document_BOID == Constants.Purchase.Objects.Invoice.Id && Document_DiscountDate != DateTime.MinValue)
            {
                // Whole days only: discount date on the 10th at 00:00 and payment on the 9th at
                // 12:00 differ by 0.5 days, so no discount applies.
                if((Document_DiscountDate - PaymentDate).Days > 0)
                {
                    // Example: total 99.97 at 2 percent gives 97.9706; with CurrMod 0.05, Round5
                    // makes 97.95, and the discount is 2.02.
                    r.Amount = Math.Round(Round5(AmountTotal*(100 - DiscountPercent)/100, CurrMod) , 2);
                    r.Discount = AmountTotal - r.Amount;
                    r.DiscountDate = Document_DiscountDate;
                    return r;
                }
            }
            r.Amount = AmountTotal;
            r.Discount = 0;
            r.DiscountDate = DateTime.MinValue;
            return r;
        }

        /// <summary>
        /// Only steps 0.05 and 0.1 round, to the nearest multiple using banker's rounding; any
        /// other step returns d unchanged.
        /// </summary>
        private static decimal Round5(decimal d, decimal cd = 0.05m)
        {
            try
            {
                if (cd == 0.05m)
                    return Math.Round(d/5, 2)*5;
                if (cd == 0.1m)
                    return Math.Round(d/10, 2)*10;
                return d;
            }
            catch (Exception)
            {
                return d;
            }
            
        }
    }
}
