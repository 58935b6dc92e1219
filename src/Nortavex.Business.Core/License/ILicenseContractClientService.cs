using System.Collections.Generic;
using System.Security;
using System.Threading.Tasks;

namespace Nortavex.Business.License
{
    /// <summary>
    /// Communication layer for license contract service and products
    /// </summary>
    public interface ILicenseContractClientService
    {
        /// <summary>
        /// Returns a token that the other calls take.
        /// </summary>
        Task<string> LogonAsync(string username, SecureString password);
        /// <summary>
        /// Synchronous twin of LogonAsync.
        /// </summary>
        string Logon(string username, SecureString password);
        Task CreateLicenseRequestAsync(string token, LicenseContractData contract);
        Task<LicenseRequesterData> GetRequesterInfoAsync(string token);
        /// <summary>
        /// The only synchronous pricing call; the price depends on the package and the quantity.
        /// </summary>
        decimal GetLicensePackagePrice(string token, long packageId, long quantity);
        Task<IEnumerable<LicensePackageData>> GetLicensePackagesAsync(string token);
        Task<bool> RevokeLicenseContractRequestAsync(string token);
        Task<LicenseContractData> GetActiveLicenseContractAsync(string token);
        /// <summary>
        /// Overload that limits the results to the given nortavex ids.
        /// </summary>
        Task<IEnumerable<LicensePackageData>> GetLicensePackagesAsync(string token, IEnumerable<long> nortavexIds);
        Task<LicenseRequestStatus> GetLicenseRequestStatusAsync(string token);
    }
}
