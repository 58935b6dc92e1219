using System.Runtime.Serialization;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// Logon data for the licensing service: the user and the portal asking.
    /// </summary>
    [DataContract]
    public class LicenseContractServiceCredentials
    {
        [DataMember]
        public string username;
        [DataMember]
        public string password;
        [DataMember]
        public string portalGuid;
    }
}
