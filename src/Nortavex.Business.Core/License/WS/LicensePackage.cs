using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// A licence package offered by the licensing service: the modules it opens and the
    /// quantities it includes.
    /// </summary>
    [DataContract]
    public class LicensePackage
    {
        [DataMember]
        public long id;
        [DataMember]
        public string code;
        [DataMember]
        public string name;
        [DataMember]
        public string picturename;
        [DataMember]
        public double order;
        [DataMember]
        public long version;
        [DataMember]
        public List<int> modules;
        [DataMember]
        public List<LicensePackageQuantity> quantities;
    }
}
