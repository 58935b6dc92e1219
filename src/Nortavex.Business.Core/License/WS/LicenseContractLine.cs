using System.Runtime.Serialization;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// One package of a licence contract, with its quantity and price.
    /// </summary>
    [DataContract]
    public class LicenseContractLine
    {
        [DataMember]
        public long packageId;
        [DataMember]
        public int quantity;
        [DataMember]
        public decimal price;
        [DataMember]
        public decimal amount;
    }
}
