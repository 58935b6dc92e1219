/*
 * Adds the biller's certificate to every outgoing SOAP request of a WSE 3 client. WSE asks the
 * policy assertion for a client output filter, and the filter gets the certificate the assertion
 * was built with. On each message the filter appends a wsse:Security header holding the
 * certificate's raw bytes as a base64 binary security token, then lets the message continue. Only
 * the certificate's public bytes are written; the body is left as it is.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using Microsoft.Web.Services3;
using Microsoft.Web.Services3.Design;

namespace Nortavex.Connectivity.eBilling.PostFinance.PolicyAssertions
{
    /// <summary>
    /// Identifies the biller to the PostFinance web services with its X.509 certificate, sent as a
    /// WS-Security binary security token in each request's header.
    /// </summary>
    [Obsolete("CR 41494")]
    public class CertificateClientAssertion : PolicyAssertion
    {
        /// <summary>
        /// The X.509 v3 value type of the OASIS token profile, telling the receiver how to read the
        /// token's bytes.
        /// </summary>
        public const string X509TokenType = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3";
        public const string Base64EncodingType = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary";

        private X509Certificate2 certificate;

        public CertificateClientAssertion(X509Certificate2 certificate)
        {
            this.certificate = certificate;
        }

        public override SoapFilter CreateClientOutputFilter(FilterCreationContext context)
        {
            // Each creation request gets a new filter, and every filter shares the same
            // certificate reference.
            return new ClientOutputFilter(this.certificate);
        }

        private class ClientOutputFilter : SoapFilter
        {
            private X509Certificate2 certificate;

            public ClientOutputFilter(X509Certificate2 certificate)
            {
                this.certificate = certificate;
            }

            public override SoapFilterResult ProcessMessage(SoapEnvelope envelope)
            {
                // The namespace is taken from UsernameClientAssertion so both assertions write the
                // same wsse elements. Each call appends a new Security element rather than reusing
                // one already in the header.
                XmlElement security = envelope.CreateElement("wsse", "Security", UsernameClientAssertion.WsseNamespace);
                XmlElement token = envelope.CreateElement("wsse", "BinarySecurityToken", UsernameClientAssertion.WsseNamespace);
                token.SetAttribute("ValueType", X509TokenType);
                token.SetAttribute("EncodingType", Base64EncodingType);
                // RawData is the certificate's DER encoding, base64-encoded to match the
                // EncodingType above. The constructor does not check for null, so a null
                // certificate fails here, at send time.
                token.InnerText = Convert.ToBase64String(certificate.RawData);
                security.AppendChild(token);
                envelope.Header.AppendChild(security);
                return SoapFilterResult.Continue;
            }
        }
    }
}
