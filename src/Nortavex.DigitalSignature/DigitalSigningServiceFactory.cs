/*
 * Builds the PDF signing service for one user from that user's active external connector
 * configuration. GetDigitalSigningService reads a single XML configuration row and flattens the
 * root's child elements into a name-to-text dictionary. It then switches on the ServiceDescription
 * value to return either a copying mock or an ExternalSigningService that wraps the remote AIS
 * signer or the test-certificate signer. The optional Name, Location, Reason and ContactInfo
 * settings become the SignatureData written into the PDF. A missing configuration or an unknown
 * service name throws a LocalizableException; there is no fallback service.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.DigitalSignature.ExternalSigner;
using Nortavex.DigitalSignature.NortavexAisService;
using Nortavex.DocumentServer.DigitalSignature;
using Nortavex.ObjectModel;

namespace Nortavex.DigitalSignature
{
    public class DigitalSigningServiceFactory : IDigitalSigningServiceFactory
    {
        /// <summary>
        /// Used for the query, the GUID lookup and the item-name cache, and passed to the AIS
        /// signer, which reads its GUID and current user.
        /// </summary>
        private readonly Portal portal;

        public static TraceSource ts = new TraceSource("Portal.Documents.DigitalSignature");

        /// <summary>
        /// Resolved to an item ID at query time and compared with ExternalConnectorUser_BOID to
        /// select the connector link used for digital signatures.
        /// </summary>
        private const string DigitalSignatureProviderConnectorUserGuid = "1e7bbb8d-df45-4e23-b459-1774cea11c89";

        public DigitalSigningServiceFactory(Portal portal)
        {
            this.portal = portal;
        }

        public IDigitalSigningService GetDigitalSigningService(ItemUniqueId userId)
        {
            // Both the connector and the user link must be active. With TOP 1 and no ordering, a
            // user with several active links gets whichever row the database returns first.
            var digitalSignatureProviderConnectorXmlConfigTable = portal.GetTable(
                $@"SELECT TOP 1 ExternalConnector_ConfigXML
FROM terpExternalConnectorsUsers 
JOIN terpExternalConnectors ON ExternalConnectorUser_ExternalConnector_ID = ExternalConnector_ID
WHERE ExternalConnectorUser_BOID = {portal.GetItemIDbyGUID(DigitalSignatureProviderConnectorUserGuid)} 
AND ExternalConnectorUser_User_ID = {userId}
AND ExternalConnector_Active = 1 
AND ExternalConnectorUser_Active = 1");

            if (digitalSignatureProviderConnectorXmlConfigTable.RowCount == 0)
            {
                ts.Error($"No digital signature configuration for user [{portal.Cache.GetItemTextShort(userId.Id)}]");
                var notFoundException = new LocalizableException("DigitalSignatureProviderConnetorNotFound", "Failed to found digital signature provider connector for user [{user:Medium}]");
                notFoundException.LocalizableMessage.SetId("user", userId.Id);
                throw notFoundException;
            }

            var configElement = XDocument.Parse(digitalSignatureProviderConnectorXmlConfigTable.GetValueAsString(0, "ExternalConnector_ConfigXML")).Root;
            // ToDictionary throws on duplicate local names, so two elements with the same name
            // fail here. For example,
            // <Config><ServiceDescription>Mock</ServiceDescription></Config> yields
            // {ServiceDescription: Mock}.
            var settingsDictionary = configElement.Elements().ToDictionary(x => x.Name.LocalName, x => x.Value);

            // A present but empty element passes this check and then falls through to the default
            // case below.
            if (!settingsDictionary.TryGetValue("ServiceDescription", out string serviceName))
            {
                var invalidConfigurationException = new LocalizableException("DigitalSignatureProviderInvalidConfiguration",
                        "Digital signature provider connector configuration is broken. [{elementName}] element is empty or invalid");
                invalidConfigurationException.LocalizableMessage.SetString("elementName", "ServiceDescription");
                throw invalidConfigurationException;
            }

            // Invariant lower-casing makes the match case-insensitive, so Mock and MOCK both
            // select the mock service.
            switch (serviceName.ToLower(CultureInfo.InvariantCulture))
            {
                case "mock":
                    return new MockDigitalSigningService();
                case "swisscom":
                    // Missing keys leave these values null. The signer constructor rejects a null
                    // or empty thumbprint with ArgumentNullException, while a null Url is only
                    // used later, when a signature is requested.
                    settingsDictionary.TryGetValue("Url", out string serviceUrl);
                    settingsDictionary.TryGetValue("CertificateThumbprint", out string thumbprint);

                    var signatureData = ParseSingatureDataFromConfiguration(settingsDictionary);

                    var nortavexAisSigner = new NortavexAisSigner(portal, serviceUrl, thumbprint);
                    return new ExternalSigningService(nortavexAisSigner, signatureData);
                case "testcertificate":
                    var externalSignerData = ParseSingatureDataFromConfiguration(settingsDictionary);
                    return new ExternalSigningService(new TestCertificateSigner(),
                        externalSignerData);
                default:
                    var localizableException = new LocalizableException("DigitalSignatureProviderWrongServiceName",
                            "Wrong or unsupported digital signature provider '[{serviceName}]' for user [{user:Medium}]");
                    localizableException.LocalizableMessage.SetString("serviceName", serviceName);
                    localizableException.LocalizableMessage.SetId("user", userId.Id);
                    ts.TraceEvent(TraceEventType.Information, 0, localizableException.Message);
                    throw localizableException;
            }
        }

        private SignatureData ParseSingatureDataFromConfiguration(Dictionary<string, string> settings)
        {
            settings.TryGetValue("Name", out var name);
            settings.TryGetValue("Location", out var location);
            settings.TryGetValue("Reason", out var reason);
            settings.TryGetValue("ContactInfo", out var contactInfo);

            return new SignatureData
            {
                Name = name,
                Location = location,
                Reason = reason,
                ContactInfo = contactInfo
            };
        }
    }
}
