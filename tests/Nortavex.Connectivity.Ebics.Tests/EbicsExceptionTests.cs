/*
 * Tests how failures surface as EbicsException: its translation key, its message and whether it is
 * recoverable. A decorator configuration swaps in a wrong PIN and passes everything else through.
 * The test bed's bank folder, named by an environment variable, lets a test clear the transport's
 * folder or point it at a second, empty bank.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security;
using Xunit;

namespace Nortavex.Connectivity.Ebics.Tests
{
    public class EbicsExceptionTests
    {
        /// <summary>The connector configuration with another PIN.</summary>
        private sealed class OtherPinConfiguration : IEbicsConnectorConfiguration
        {
            /// <summary>
            /// Property reads and the BankName and PaymentOrderStartDate writes go to this wrapped
            /// configuration; only Pin differs.
            /// </summary>
            private readonly IEbicsConnectorConfiguration inner;

            public OtherPinConfiguration(IEbicsConnectorConfiguration inner, string pin)
            {
                this.inner = inner;
                Pin = EbicsTestBed.Secure(pin);
            }

            public SecureString Pin { get; }
            public string XmlConfiguration => inner.XmlConfiguration;
            public byte[] SecurityFile => inner.SecurityFile;
            public Dictionary<EbicsOrderType, EbicsBtfParameter> OrderTypeMappings => inner.OrderTypeMappings;
            public Dictionary<EbicsOrderStatusType, EbicsBtfParameter> OrderStatusTypeMappings => inner.OrderStatusTypeMappings;
            public Dictionary<EbicsAccountStatementType, EbicsBtfParameter> AccountStatementTypeMappings => inner.AccountStatementTypeMappings;
            public PrimeEbicsVersion EbicsVersion => inner.EbicsVersion;
            public string CertificateThumbprint => inner.CertificateThumbprint;
            public DateTime IniTimestamp => inner.IniTimestamp;
            public DateTime HiaTimestamp => inner.HiaTimestamp;
            public string BankName { get => inner.BankName; set => inner.BankName = value; }
            public DateTime PaymentOrderStartDate { get => inner.PaymentOrderStartDate; set => inner.PaymentOrderStartDate = value; }
            /// <summary>
            /// Every operation throws NotSupportedException, so a test using this wrapper fails if
            /// the code under test calls any of them.
            /// </summary>
            public string BuildXml() => throw new NotSupportedException();
            public void SendIniToBank(string temporaryPath) => throw new NotSupportedException();
            public void SendHiaToBank(string temporaryPath) => throw new NotSupportedException();
            public Tuple<byte[], byte[]> DownloadBankKeys(string temporaryPath) => throw new NotSupportedException();
            public void AcceptBankKeys(string temporaryPath) => throw new NotSupportedException();
            public void DeclineBankKeys() => throw new NotSupportedException();
            public IniInfo GetIniInfo(string temporaryPath) => throw new NotSupportedException();
            public HiaInfo GetHiaInfo(string temporaryPath) => throw new NotSupportedException();
            public void UpdateToH005(string temporaryPath) => throw new NotSupportedException();
            public string CheckConnectorConfigurationState(string temporaryPath) => throw new NotSupportedException();
        }

        [Fact]
        public void WrongPinIsInvalidPassword()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = new OtherPinConfiguration(bed.CreateConfiguration(), "wrong");

                // Opening the service with the wrong PIN fails at once, with the InvalidPassword
                // key and as not recoverable.
                var exception = Assert.Throws<EbicsException>(() => EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath));

                Assert.Equal("InvalidPassword", exception.LocalizableMessage.TranslationKey);
                Assert.False(exception.IsRecoverable);
            }
        }

        [Fact]
        public void WrongPinLeavesNoKeyFileInTheTemporaryDirectory()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = new OtherPinConfiguration(bed.CreateConfiguration(), "wrong");

                Assert.Throws<EbicsException>(() => EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath));

                // Even after the failed open, the temporary path must hold no files, so no copy of
                // the key file is left there.
                Assert.Empty(Directory.GetFiles(bed.TemporaryPath));
            }
        }

        [Fact]
        public void OrderBeforeKeyInitialisationIsRecoverable()
        {
            using (var bed = new EbicsTestBed())
            {
                using (var service = EbicsServiceFactory.GetEbicsService(bed.CreateConfiguration(), bed.TemporaryPath))
                {
                    // No INI or HIA has been sent for this configuration, and the upload then
                    // fails as recoverable with the UnknownError key.
                    var exception = Assert.Throws<EbicsException>(() =>
                        service.UploadOrder(new byte[] { 1 }, EbicsOrderType.pain001, "payment.xml"));

                    Assert.True(exception.IsRecoverable);
                    Assert.Equal("UnknownError", exception.LocalizableMessage.TranslationKey);
                }
            }
        }

        [Fact]
        public void TransportFailureCarriesItsMessage()
        {
            using (var bed = new EbicsTestBed())
            {
                // Starts from the shared configuration with exchanged keys, then clears the
                // variable so the transport has no bank folder. The bed's Dispose sets it back.
                var configuration = bed.CreateInitialisedConfiguration();
                Environment.SetEnvironmentVariable("SUBSEMBLY_EBICS_BANK_FOLDER", null);

                using (var service = EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath))
                {
                    var exception = Assert.Throws<EbicsException>(() =>
                        service.UploadOrder(new byte[] { 1 }, EbicsOrderType.pain001, "payment.xml"));

                    Assert.False(exception.IsRecoverable);
                    Assert.Contains("SUBSEMBLY_EBICS_BANK_FOLDER", exception.Message);
                }
            }
        }

        [Fact]
        public void BankReturnCodeOfAKeyOrderBecomesTheExceptionKey()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateConfiguration();
                // INI and HIA reach this bed's bank folder.
                configuration.SendIniToBank(bed.TemporaryPath);
                configuration.SendHiaToBank(bed.TemporaryPath);
                // Another bank, which has never seen this subscriber.
                using (var otherBank = new EbicsTestBed())
                {
                    // Creating the second bed pointed the variable at its empty bank folder, so
                    // the key download reaches a bank that does not know USER1. The bank's code
                    // 091002 appears in the message, and its name becomes the translation key.
                    // Disposing the inner bed restores the outer bed's folder.
                    var exception = Assert.Throws<EbicsException>(() => configuration.DownloadBankKeys(bed.TemporaryPath));

                    Assert.Equal("EBICS_INVALID_USER_OR_USER_STATE", exception.LocalizableMessage.TranslationKey);
                    Assert.Contains("091002", exception.Message);
                }
            }
        }
    }
}
