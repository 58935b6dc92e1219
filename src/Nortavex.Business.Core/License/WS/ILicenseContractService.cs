/*
 * Declares the WCF contract that LicenseContractServiceCaller opens a new channel on for every
 * call. LicenseContractClientService wraps each operation one to one and converts the
 * data-contract types it returns into its own classes.
 */
using System.Collections.Generic;
using System.ServiceModel;
using Nortavex.Business.License;
using Nortavex.WS.Entities.Licenses;

namespace Nortavex.WS.Services
{
    /// <summary>
    /// The licensing service's contract. Every call except the logon takes the token that the
    /// logon returns.
    /// </summary>
    [ServiceContract]
    public interface ILicenseContractService
    {
        [OperationContract]
        string CustomerLogon(LicenseContractServiceCredentials credentials);

        /// <summary>
        /// A returned id of 0 is turned into a LocalizableException by CreateLicenseRequestAsync.
        /// </summary>
        [OperationContract]
        LicenseContractRequestResult CreateLicenseContract(LicenseContract contract, string token);

        [OperationContract]
        decimal GetPackagePrice(long packageId, long quantity, string token);

        [OperationContract]
        LicensePackagesList GetActualLicensePackages(string token);

        [OperationContract]
        LicensePackagesList GetLicensePackages(IEnumerable<long> nortavexIds, string token);

        [OperationContract]
        LicenseRequesterInfo GetLicenseRequesterInfo(string token);

        /// <summary>
        /// A null result is passed on as null by ConvertLicenseContractData.
        /// </summary>
        [OperationContract]
        LicenseContract GetActiveLicenseContract(string token);

        [OperationContract]
        bool RevokeLicenseContractRequest(string token);

        [OperationContract]
        LicenseRequestStatus GetLicenseRequestStatus(string token);
    }
}
