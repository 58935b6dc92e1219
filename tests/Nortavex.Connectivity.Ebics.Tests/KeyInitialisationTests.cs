/*
 * Tests the key initialisation of the EBICS configuration against the bed's bank folder. It covers
 * sending INI and HIA, downloading and then accepting or declining the bank keys, the INI and HIA
 * key details, the state report and the upgrade from H004 to H005. Results are checked through the
 * configuration's timestamps and key file bytes, and through the contact read back from its XML.
 */
using System;
using System.IO;
using System.Linq;
using Subsembly.EBICS;
using Xunit;

namespace Nortavex.Connectivity.Ebics.Tests
{
    public class KeyInitialisationTests
    {
        [Fact]
        public void IniHiaAndHpbExchangeTheKeys()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateConfiguration();
                // Kept to show that the exchange replaces the key file bytes.
                var emptyKeyFile = configuration.SecurityFile;

                configuration.SendIniToBank(bed.TemporaryPath);
                configuration.SendHiaToBank(bed.TemporaryPath);
                // The pair holds the digests of the bank's authentication key and encryption key,
                // in that order, as the asserts below compare them.
                var digests = configuration.DownloadBankKeys(bed.TemporaryPath);
                configuration.AcceptBankKeys(bed.TemporaryPath);

                Assert.NotEqual(default(DateTime), configuration.IniTimestamp);
                Assert.NotEqual(default(DateTime), configuration.HiaTimestamp);
                // The new keys were written to the key file that the configuration keeps.
                Assert.NotEqual(emptyKeyFile, configuration.SecurityFile);
                var contact = EbicsTestBed.LoadContact(configuration.XmlConfiguration);
                Assert.True(contact.HaveUserKeys);
                Assert.True(contact.HaveBankKeys);
                Assert.Equal(digests.Item1, contact.BankAuthenticationPubKey.GetPubKeyDigest(false).ToArray());
                Assert.Equal(digests.Item2, contact.BankEncryptionPubKey.GetPubKeyDigest(false).ToArray());
                // The bank holds the subscriber's keys.
                Assert.True(File.Exists(Path.Combine(bed.BankFolder, "users", "TESTHOST_PARTNER1_USER1.xml")));
            }
        }

        [Fact]
        public void DeclinedBankKeysCannotBeAccepted()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateConfiguration();
                configuration.SendIniToBank(bed.TemporaryPath);
                configuration.SendHiaToBank(bed.TemporaryPath);
                configuration.DownloadBankKeys(bed.TemporaryPath);

                // After declining, accepting throws InvalidOperationException, and the contact
                // still has no bank keys.
                configuration.DeclineBankKeys();

                Assert.Throws<InvalidOperationException>(() => configuration.AcceptBankKeys(bed.TemporaryPath));
                Assert.False(EbicsTestBed.LoadContact(configuration.XmlConfiguration).HaveBankKeys);
            }
        }

        [Fact]
        public void IniInfoShowsTheSignatureKeyOnceItExists()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateConfiguration();

                // Before INI, the signature key info has an empty modulus and version None.
                var before = configuration.GetIniInfo(bed.TemporaryPath);
                configuration.SendIniToBank(bed.TemporaryPath);
                var after = configuration.GetIniInfo(bed.TemporaryPath);
                var hia = configuration.GetHiaInfo(bed.TemporaryPath);

                Assert.Equal("USER1", before.UserId);
                Assert.Equal("PARTNER1", before.PartnerId);
                Assert.Empty(before.SignatureKeyInfo.Modulus);
                Assert.Equal(PrimeEbicsSecurityCode.None, before.SignatureKeyInfo.Version);
                Assert.Equal(PrimeEbicsSecurityCode.A006, after.SignatureKeyInfo.Version);
                // With leading zero bytes skipped, 256 bytes remain, so the modulus is 2048 bits.
                Assert.Equal(256, after.SignatureKeyInfo.Modulus.SkipWhile(b => b == 0).Count());
                Assert.Equal(32, after.SignatureKeyInfo.Hash.Length);
                Assert.NotNull(after.SignatureKeyInfo.HashAlgorithm);
                // HIA was not sent, so the authentication key is still empty.
                Assert.Empty(hia.AuthenticationKeyInfo.Modulus);
            }
        }

        [Fact]
        public void StateReportListsPublicAndStoredPrivateKeys()
        {
            using (var bed = new EbicsTestBed())
            {
                // The shared initialised configuration, so both user and bank keys exist.
                var configuration = bed.CreateInitialisedConfiguration();

                var report = configuration.CheckConnectorConfigurationState(bed.TemporaryPath);

                // Checks fragments of the report text, and the report must not contain !ERROR!.
                Assert.Contains("UserId:[USER1], HaveBankKeys:[True], HaveUserKeys:[True]", report);
                Assert.Contains("BankEncryptionPubKey Length:2048, Valid:True", report);
                Assert.Contains("Private key for [A006]. Actual code:A006, Length:[2048]", report);
                Assert.Contains("keyFileKey[0][2]", report);
                Assert.DoesNotContain("!ERROR!", report);
            }
        }

        [Fact]
        public void UpdateToH005SwitchesTheContactVersion()
        {
            using (var bed = new EbicsTestBed())
            {
                // Built from H004 params, then upgraded; both the wrapper's EbicsVersion and the
                // saved contact must show H005.
                var configuration = new EbicsConnectorConfiguration(bed.CreateParams(PrimeEbicsVersion.H004));

                configuration.UpdateToH005(bed.TemporaryPath);

                Assert.Equal(PrimeEbicsVersion.H005, configuration.EbicsVersion);
                Assert.Equal(EbicsVersion.H005, EbicsTestBed.LoadContact(configuration.XmlConfiguration).Version);
            }
        }
    }
}
