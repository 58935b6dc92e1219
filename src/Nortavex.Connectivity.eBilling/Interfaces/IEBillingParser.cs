using System.Xml.Linq;

namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// Reads one format of electronic invoice (a ZUGFeRD version) into <see cref="EBillingData"/>.
    /// </summary>
    public interface IEBillingParser
    {
        /// <summary>Whether the document is in the format this parser reads.</summary>
        bool IsSuitable(XDocument source);

        EBillingData ParseEBillingXml(string xmlDoc);
    }
}
