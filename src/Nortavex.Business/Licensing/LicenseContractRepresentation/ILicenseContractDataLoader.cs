/*
 * Loads a license contract with its items asynchronously by id, and the total amount of active
 * contract packages.
 */
namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
   using System.Threading.Tasks;


   public interface ILicenseContractDataLoader
   {
      Task<LicenseContract> GetContractItemsAsync(long licenseContractId);

      decimal LoadActiveLicenseContractPackagesTotalAmount();
   }
}
