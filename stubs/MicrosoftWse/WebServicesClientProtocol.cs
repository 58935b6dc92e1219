// Stand-in for Microsoft.Web.Services3.WebServicesClientProtocol (WSE 3.0, no registry serves it):
// a SOAP client proxy that runs the client output filters of its policy on every request.
using System.Web.Services.Protocols;
using System.Xml;
using Microsoft.Web.Services3.Design;

namespace Microsoft.Web.Services3
{
    public class WebServicesClientProtocol : SoapHttpClientProtocol
    {
        private Policy policy;

        /// <summary>
        /// The policy applied to the requests sent from now on (null: none).
        /// </summary>
        public void SetPolicy(Policy policy)
        {
            this.policy = policy;
        }

        /// <summary>
        /// Runs each assertion's client output filter on an envelope of its own and sends the
        /// header elements the filters wrote along with the message.
        /// </summary>
        protected override XmlWriter GetWriterForMessage(SoapClientMessage message, int bufferSize)
        {
            if (this.policy != null)
            {
                foreach (PolicyAssertion assertion in this.policy.Assertions)
                {
                    SoapFilter filter = assertion.CreateClientOutputFilter(new FilterCreationContext());
                    if (filter == null)
                        continue;
                    SoapEnvelope envelope = new SoapEnvelope();
                    filter.ProcessMessage(envelope);
                    foreach (XmlNode node in envelope.Header.ChildNodes)
                    {
                        if (node is XmlElement)
                            message.Headers.Add(new SoapUnknownHeader { Element = (XmlElement)node });
                    }
                }
            }
            return base.GetWriterForMessage(message, bufferSize);
        }
    }
}
