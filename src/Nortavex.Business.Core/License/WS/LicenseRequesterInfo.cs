using System.Runtime.Serialization;
using Nortavex.Business.License;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// Who asks for a licence, as the licensing service knows them.
    /// </summary>
    [DataContract]
    public class LicenseRequesterInfo
    {
        [DataMember]
        public string requester;
        [DataMember]
        public string version;
        [DataMember]
        public string licensetype;
        [DataMember]
        public string currency;
        [DataMember]
        public LicenseContractSupportType supportType;
        [DataMember]
        public int contractNumber;
    }
}
