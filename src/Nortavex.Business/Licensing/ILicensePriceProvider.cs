/*
 * Returns the decimal price of a license package, looked up by its id, for a given quantity.
 */
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.Licensing
{
   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Global;
   using OblaTec.BusinessSuite;

   public interface ILicensePriceProvider
   {
      decimal GetPackagePrice(long packageId, int quantity);
   }
}
