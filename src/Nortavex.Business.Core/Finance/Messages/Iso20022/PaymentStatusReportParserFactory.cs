using System;
using System.Xml;
using System.Xml.Linq;
using Nortavex.Utils;

namespace Nortavex.Business.Finance.Messages.Iso20022
{
    /// <summary>
    /// Accepts customer payment status reports (pain.002) of any version; their elements carry
    /// the same names, so one parser reads them all.
    /// </summary>
    public class PaymentStatusReportParserFactory : IPaymentStatusReportParserFactory
    {
        public IPaymentStatusReportParser GetPaymentStatusReportParser(string content)
        {
            if (content.IsEmpty())
            {
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }

            XDocument document;
            try
            {
                document = XDocument.Parse(content);
            }
            catch (XmlException)
            {
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }

            // The root's namespace names the message, e.g. urn:iso:std:iso:20022:tech:xsd:pain.002.001.03.
            if (document.Root.Name.NamespaceName.IndexOf("pain.002", StringComparison.OrdinalIgnoreCase) < 0)
            {
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }

            return new PaymentStatusReportParser();
        }
    }
}
