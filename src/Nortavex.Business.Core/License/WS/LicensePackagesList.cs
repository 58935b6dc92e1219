using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Nortavex.WS.Entities.Licenses
{
    /// <summary>
    /// The licence packages the licensing service returns.
    /// </summary>
    [CollectionDataContract]
    public class LicensePackagesList : List<LicensePackage>
    {
    }
}
