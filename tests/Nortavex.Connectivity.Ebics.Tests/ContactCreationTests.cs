/*
 * Tests that the EBICS connector configuration turns its creator parameters into a saved contact
 * and a key file, and that it rejects bad host, subscriber or security settings with an
 * ArgumentException. Each test uses its own test bed, whose temporary directory receives the key
 * file. The last test ties the wrapper enums to the library's enums by name and number.
 */
using System;
using System.IO;
using Subsembly.EBICS;
using Xunit;

namespace Nortavex.Connectivity.Ebics.Tests
{
    public class ContactCreationTests
    {
        [Fact]
        public void CreatorParamsBecomeContactXmlAndKeyFile()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateConfiguration();

                // The XML configuration is read back through the library's own contact loader, so
                // the assertions check what the library sees.
                var contact = EbicsTestBed.LoadContact(configuration.XmlConfiguration);
                Assert.Equal("TESTHOST", contact.HostID);
                Assert.Equal("https://127.0.0.1/ebics", contact.HostURL);
                Assert.Equal("USER1", contact.UserID);
                Assert.Equal("PARTNER1", contact.PartnerID);
                Assert.Equal(EbicsVersion.H005, contact.Version);
                Assert.Equal(EbicsSecurityCode.A006, contact.SignatureVersion);
                Assert.Equal(EbicsSecurityCode.X002, contact.AuthenticationVersion);
                Assert.Equal(EbicsSecurityCode.E002, contact.EncryptionVersion);
                // The saved contact names the void medium, under the key file's name.
                Assert.Equal(EbicsSecurityMediumType.SMVoid, contact.SecurityMediumType);
                // Matches the Filename given in the bed's creator params.
                Assert.Equal("user.smb", contact.SecurityMediumID);

                // The key file is taken into the configuration and removed from the directory.
                Assert.NotEmpty(configuration.SecurityFile);
                Assert.False(File.Exists(Path.Combine(bed.TemporaryPath, "user.smb")));
                // The key file now exists only as bytes in SecurityFile. To check it, the test
                // writes them under another name and opens them with the bed's PIN.
                var medium = new EbicsSecurityMediumFileSMB();
                var keyFile = Path.Combine(bed.TemporaryPath, "check.smb");
                File.WriteAllBytes(keyFile, configuration.SecurityFile);
                Assert.True(medium.Select(keyFile));
                Assert.True(medium.Authenticate(EbicsTestBed.Pin));
            }
        }

        /// <summary>
        /// Each case sets one field of otherwise valid params to a bad value: an empty or
        /// 36-character id, a plain http address, or text that is no address.
        /// </summary>
        [Theory]
        [InlineData("HostId", "", "EbicsWizardHostInfo_BadHostID")]
        [InlineData("HostId", "123456789012345678901234567890123456", "EbicsWizardHostInfo_BadHostID")]
        [InlineData("UriString", "http://127.0.0.1/ebics", "EbicsWizardHostInfo_BadURL")]
        [InlineData("UriString", "not an address", "EbicsWizardHostInfo_BadURL")]
        [InlineData("UserId", "", "EbicsWizardUserInfo_BadUserID")]
        [InlineData("PartnerId", "123456789012345678901234567890123456", "EbicsWizardUserInfo_BadPartnerID")]
        public void InvalidHostOrSubscriberIsRejected(string field, string value, string expectedMessage)
        {
            using (var bed = new EbicsTestBed())
            {
                var creatorParams = bed.CreateParams();
                // GetField finds only public fields by exact name. If a member is renamed or
                // turned into a property, it returns null and SetValue throws, failing the case.
                typeof(EbicsContactCreatorParams).GetField(field).SetValue(creatorParams, value);

                var exception = Assert.Throws<ArgumentException>(() => new EbicsConnectorConfiguration(creatorParams));
                Assert.Equal(expectedMessage, exception.Message);
            }
        }

        [Theory]
        // A004 is no longer allowed with EBICS 3.0 (H005).
        [InlineData(PrimeEbicsVersion.H005, PrimeEbicsSecurityCode.A004, PrimeEbicsSecurityCode.X002, PrimeEbicsSecurityCode.E002, "Unsupported signatureVersion")]
        // An authentication code in the signature slot fails the signature mask.
        [InlineData(PrimeEbicsVersion.H005, PrimeEbicsSecurityCode.X002, PrimeEbicsSecurityCode.X002, PrimeEbicsSecurityCode.E002, "Unsupported signatureVersion")]
        [InlineData(PrimeEbicsVersion.H004, PrimeEbicsSecurityCode.A006, PrimeEbicsSecurityCode.X001, PrimeEbicsSecurityCode.E002, "Unsupported authenticationVersion")]
        [InlineData(PrimeEbicsVersion.H005, PrimeEbicsSecurityCode.A006, PrimeEbicsSecurityCode.X002, PrimeEbicsSecurityCode.E001, "Unsupported encryptionVersion")]
        public void SecurityCodesMustSuitTheVersionAndTheirSlot(PrimeEbicsVersion version, PrimeEbicsSecurityCode signature,
            PrimeEbicsSecurityCode authentication, PrimeEbicsSecurityCode encryption, string expectedMessage)
        {
            using (var bed = new EbicsTestBed())
            {
                // The bed's params are valid, so overwriting the three codes lets each case change
                // one slot at a time; H004 with X001 fails only authentication.
                var creatorParams = bed.CreateParams(version);
                creatorParams.SignatureVersion = signature;
                creatorParams.AuthenticationVersion = authentication;
                creatorParams.EncryptionVersion = encryption;

                var exception = Assert.Throws<ArgumentException>(() => new EbicsConnectorConfiguration(creatorParams));
                Assert.Equal(expectedMessage, exception.Message);
            }
        }

        [Fact]
        public void WrapperEnumsKeepTheLibraryNumbers()
        {
            // The part casts its enums to the library's by value.
            foreach (PrimeEbicsSecurityCode code in Enum.GetValues(typeof(PrimeEbicsSecurityCode)))
                Assert.Equal((int)code, (int)Enum.Parse(typeof(EbicsSecurityCode), code.ToString()));
            // Every wrapper member needs a library member of the same name with the same number;
            // Enum.Parse throws for a name the library lacks.
            foreach (PrimeEbicsVersion version in Enum.GetValues(typeof(PrimeEbicsVersion)))
                Assert.Equal((int)version, (int)(EbicsVersion)Enum.Parse(typeof(EbicsVersion), version.ToString()));
        }
    }
}
