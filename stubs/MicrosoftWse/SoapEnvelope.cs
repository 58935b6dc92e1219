// Stand-in for Microsoft.Web.Services3.SoapEnvelope (WSE 3.0, no registry serves it): the SOAP
// envelope a filter works on.
using System.Xml;

namespace Microsoft.Web.Services3
{
    public class SoapEnvelope : XmlDocument
    {
        public const string Soap11Namespace = "http://schemas.xmlsoap.org/soap/envelope/";

        public SoapEnvelope()
        {
            XmlElement envelope = this.CreateElement("soap", "Envelope", Soap11Namespace);
            this.AppendChild(envelope);
            envelope.AppendChild(this.CreateElement("soap", "Header", Soap11Namespace));
            envelope.AppendChild(this.CreateElement("soap", "Body", Soap11Namespace));
        }

        public XmlElement Header
        {
            get { return (XmlElement)this.DocumentElement.GetElementsByTagName("Header", Soap11Namespace)[0]; }
        }
    }
}
