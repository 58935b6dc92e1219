using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Discounts;

namespace Nortavex.Business.ERP.Discounts
{
    /// <summary>
    /// Adds nothing to the base class. It exists so this namespace has its own discount type.
    /// </summary>
    public class Discount : DiscountBase
    {
        /// <summary>
        /// Creates a new instance of the class.
        /// </summary>
        public Discount() : base()
        {
        }
    }
}
