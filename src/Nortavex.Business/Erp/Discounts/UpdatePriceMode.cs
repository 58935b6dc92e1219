/*
 * Chooses whether a price update overwrites existing prices or creates new ones.
 */
namespace Nortavex.Business.ERP.Discounts
{
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;

   public enum UpdatePriceMode
   {
      OverwriteExistingPrices,
      CreateNewPrices
   }
}
