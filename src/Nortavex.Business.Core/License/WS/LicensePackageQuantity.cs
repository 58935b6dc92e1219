using System.Runtime.Serialization;
using Nortavex.Business.License;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// A quantity that a licence package includes (users, companies, quota...).
    /// </summary>
    [DataContract]
    public class LicensePackageQuantity
    {
        [DataMember]
        public LicensePackageQuantityType type;
        [DataMember]
        public int quantity;
        [DataMember]
        public double order;
    }
}
