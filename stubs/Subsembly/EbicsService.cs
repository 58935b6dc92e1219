// Stand-in for the Subsembly EBICS client library (no registry serves it): the EBICS 3 service
// description (BTF parameters) of a BTU or BTD order.
namespace Subsembly.EBICS
{
    public class EbicsService
    {
        /// <summary>sElementName names the XML element that carries the description.</summary>
        public EbicsService(string sElementName)
        {
            ElementName = sElementName;
        }

        public string ElementName { get; }
        public string ServiceName { get; set; }
        public string Scope { get; set; }
        public string ServiceOption { get; set; }
        public string ContainerType { get; set; }
        public string MsgName { get; set; }
        public string MsgVersion { get; set; }

        public override string ToString()
        {
            return $"{ServiceName}/{Scope}/{ServiceOption}/{ContainerType}/{MsgName}/{MsgVersion}";
        }
    }
}
