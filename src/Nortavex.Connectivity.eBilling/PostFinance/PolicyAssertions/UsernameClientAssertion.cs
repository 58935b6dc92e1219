/*
 * Adds a WS-Security UsernameToken to every outgoing SOAP request of a WSE 3 client. The assertion
 * keeps the user name and password as SecureString. WSE asks it for a client output filter, which
 * holds the assertion itself. On each message the filter turns both secrets into ordinary strings
 * and writes them into a wsse:Security header, with the password marked by the PasswordText type.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Xml;
using Microsoft.Web.Services3;
using Microsoft.Web.Services3.Design;

namespace Nortavex.Connectivity.eBilling.PostFinance.PolicyAssertions
{
    /// <summary>
    /// Signs in to the PostFinance web services with a WS-Security username token (password in
    /// plain text, as the service is reached over HTTPS) in each request's header.
    /// </summary>
    [Obsolete("CR 41494")]
    public class UsernameClientAssertion : PolicyAssertion
    {
        /// <summary>
        /// CertificateClientAssertion builds its header in this same namespace.
        /// </summary>
        public const string WsseNamespace = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
        public const string PasswordTextType = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordText";

        /// <summary>
        /// Stored as given, not copied. If the SecureString is disposed elsewhere, the next request
        /// fails when the filter converts it.
        /// </summary>
        private SecureString username;
        private SecureString password;

        public UsernameClientAssertion(SecureString username, SecureString password)
        {
            this.username = username;
            this.password = password;
        }

        public override SoapFilter CreateClientOutputFilter(FilterCreationContext context)
        {
            // The filter gets the assertion rather than the secrets, so it reads the fields again
            // for each message.
            return new ClientOutputFilter(this);
        }

        /// <summary>
        /// Copies the SecureString into unmanaged memory and builds a managed string from it. The
        /// finally block then zeroes and frees the unmanaged copy, so that buffer is cleared even
        /// when the conversion throws.
        /// </summary>
        private static string ToPlainString(SecureString value)
        {
            IntPtr unmanagedString = IntPtr.Zero;
            try
            {
                unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(value);
                return Marshal.PtrToStringUni(unmanagedString);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
            }
        }

        private class ClientOutputFilter : SoapFilter
        {
            private UsernameClientAssertion assertion;

            public ClientOutputFilter(UsernameClientAssertion assertion)
            {
                this.assertion = assertion;
            }

            public override SoapFilterResult ProcessMessage(SoapEnvelope envelope)
            {
                XmlElement security = envelope.CreateElement("wsse", "Security", WsseNamespace);
                XmlElement token = envelope.CreateElement("wsse", "UsernameToken", WsseNamespace);
                XmlElement name = envelope.CreateElement("wsse", "Username", WsseNamespace);
                // Converted again for each message, so every request carries whatever the
                // SecureString holds when it is sent.
                name.InnerText = ToPlainString(assertion.username);
                XmlElement pass = envelope.CreateElement("wsse", "Password", WsseNamespace);
                // PasswordText sends the password as it is rather than as a digest, so no nonce or
                // creation time is written into the token.
                pass.SetAttribute("Type", PasswordTextType);
                pass.InnerText = ToPlainString(assertion.password);
                token.AppendChild(name);
                token.AppendChild(pass);
                security.AppendChild(token);
                envelope.Header.AppendChild(security);
                return SoapFilterResult.Continue;
            }
        }
    }
}
