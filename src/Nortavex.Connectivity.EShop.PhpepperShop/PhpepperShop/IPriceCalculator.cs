/*
 * Gives price info per product variant and reports which variants it covers.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
   public interface IPriceCalculator
   {
      PriceInfo GetPrice(long productVariantId);
      bool Contains(long productVariantId);
   }
}
