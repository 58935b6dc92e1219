using System.Runtime.Serialization;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// Answer to a licence request: the id of the request, 0 when it was not accepted.
    /// </summary>
    [DataContract]
    public class LicenseContractRequestResult
    {
        [DataMember]
        public long id;
    }
}
