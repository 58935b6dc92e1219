/*
 * Turns the data of one discount into a text string.
 */
namespace Nortavex.Business.Products.PriceCalculator
{
   public interface IDiscountTranslationHelper
   {
      string Translate(DiscountData discount);
   }
}
