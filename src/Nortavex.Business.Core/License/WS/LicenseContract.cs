using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Nortavex.Business.License;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// A licence contract as the licensing service sends and receives it.
    /// </summary>
    [DataContract]
    public class LicenseContract
    {
        [DataMember]
        public DateTime datefrom;
        [DataMember]
        public string currencyCode;
        [DataMember]
        public List<LicenseContractLine> lines;
        [DataMember]
        public LicenseContractSupportType supportType;
    }
}
