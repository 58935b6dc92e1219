/*
 * Exercises the EBICS service end to end against an EbicsTestBed. Each test builds a configuration
 * from the bed and places files for the bank side to serve with PutDownload. It then opens a
 * service through EbicsServiceFactory with the bed's temporary path and checks the results against
 * the bed's folders. Order and statement types are resolved through the configuration's mapping
 * dictionaries, so a test that changes a mapping restores it in a finally block. Disposing the
 * service deletes the key file it wrote into the temporary path, as the last test checks.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Xunit;

namespace Nortavex.Connectivity.Ebics.Tests
{
    public class OrderTests
    {
        /// <summary>
        /// Builds a ZIP archive in memory with one entry per name/text pair, in the order given.
        /// Each StreamWriter is disposed before the archive closes, so its entry is flushed.
        /// Passing true for leaveOpen keeps the MemoryStream usable after the archive's using block
        /// ends. ToArray is taken only then, because the archive writes its central directory when
        /// it is disposed, and reading earlier would give an incomplete archive.
        /// </summary>
        private static byte[] Zip(params (string Name, string Text)[] entries)
        {
            using (var memory = new MemoryStream())
            {
                using (var archive = new ZipArchive(memory, ZipArchiveMode.Create, true))
                {
                    foreach (var (name, text) in entries)
                    {
                        using (var writer = new StreamWriter(archive.CreateEntry(name).Open()))
                            writer.Write(text);
                    }
                }
                return memory.ToArray();
            }
        }

        [Fact]
        public void PaymentUploadAndStatusAndStatementDownloadsReachTheBank()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateInitialisedConfiguration();
                var payment = Encoding.UTF8.GetBytes("<Document>pain.001 payment</Document>");
                var statement = Encoding.UTF8.GetBytes("<Document>camt.053 statement</Document>");
                // The XML entry sits between two non-XML entries, so the status check below proves
                // it is picked out from among the others.
                bed.PutDownload("pain.002", "status.zip",
                    Zip(("readme.txt", "info"), ("status.xml", "<Document>pain.002 status</Document>"), ("log.txt", "log")));
                bed.PutDownload("camt.053", "statement.xml", statement);

                // The service gets the bed's temporary path as its working folder, where it also
                // writes the key file checked in the last test.
                using (var service = EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath))
                {
                    var orderId = service.UploadOrder(payment, EbicsOrderType.pain001, "payment.xml");
                    var status = service.DownloadOrderStatus(orderId, EbicsOrderStatusType.pain002);
                    var statementResponse = service.DownloadFinancialStatement(EbicsAccountStatementType.camt053,
                        new DateTime(2026, 12, 1), new DateTime(2026, 12, 14));

                    // Order ids have four characters: a capital letter followed by three capitals
                    // or digits, for example A001.
                    Assert.Matches("^[A-Z][A-Z0-9]{3}$", orderId);
                    // The bed stores an upload as the order id, an underscore and the file name in
                    // its upload folder, so a change to that naming breaks this path.
                    Assert.Equal(payment, File.ReadAllBytes(Path.Combine(bed.BankFolder, "upload", orderId + "_payment.xml")));
                    // Of several entries, the last .xml one is taken from the ZIP.
                    Assert.Equal("<Document>pain.002 status</Document>", Encoding.UTF8.GetString(status));
                    Assert.Equal(statement, statementResponse.Message);
                    Assert.NotNull(statementResponse.MessageId);
                }
            }
        }

        [Fact]
        public void PlainStatusFileIsReturnedAsItIsAndNoDataGivesNull()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateInitialisedConfiguration();
                bed.PutDownload("pain.002", "status.xml", Encoding.UTF8.GetBytes("<Document>plain</Document>"));

                using (var service = EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath))
                {
                    Assert.Equal("<Document>plain</Document>",
                        Encoding.UTF8.GetString(service.DownloadOrderStatus("A001", EbicsOrderStatusType.pain002)));
                    // The file was delivered; the bank has nothing more.
                    Assert.Null(service.DownloadOrderStatus("A001", EbicsOrderStatusType.pain002));
                    // No camt.053 file was put in this test, so the statement download yields null
                    // rather than a response object.
                    Assert.Null(service.DownloadFinancialStatement(EbicsAccountStatementType.camt053, DateTime.Today, DateTime.Today));
                }
            }
        }

        [Fact]
        public void EmptyMappingValuesAreLeftOutOfTheServiceDescription()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateInitialisedConfiguration();
                // Without a message name the bank serves the download by service name.
                configuration.AccountStatementTypeMappings[EbicsAccountStatementType.camt054] =
                    new EbicsBtfParameter("", "") { ServiceName = "REP", Scope = "" };
                // The download is keyed by the service name REP, matching the mapping above,
                // rather than by a message name.
                bed.PutDownload("REP", "report.xml", Encoding.UTF8.GetBytes("<Document>camt.054</Document>"));

                // The finally block restores the mapping even when the assertion inside it fails,
                // so later tests see the configuration as it was.
                try
                {
                    using (var service = EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath))
                    {
                        var response = service.DownloadFinancialStatement(EbicsAccountStatementType.camt054, DateTime.Today, DateTime.Today);

                        Assert.Equal("<Document>camt.054</Document>", Encoding.UTF8.GetString(response.Message));
                    }
                }
                finally
                {
                    // The initialised configuration is shared between tests.
                    configuration.AccountStatementTypeMappings.Remove(EbicsAccountStatementType.camt054);
                }
            }
        }

        [Fact]
        public void UnmappedOrNullMappedOrderTypeIsUnsupported()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateConfiguration();
                // An entry set to null is a different case from a missing entry, and both must
                // give UnsupportedOrderType.
                configuration.OrderStatusTypeMappings[EbicsOrderStatusType.dtaProcessingLog] = null;

                using (var service = EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath))
                {
                    // The unmapped case relies on EbicsOrderType.none having no mapping in this
                    // configuration.
                    var unmapped = Assert.Throws<EbicsException>(() => service.UploadOrder(new byte[] { 1 }, EbicsOrderType.none, "x.xml"));
                    var nullMapped = Assert.Throws<EbicsException>(() => service.DownloadOrderStatus("A001", EbicsOrderStatusType.dtaProcessingLog));
                    var statement = Assert.Throws<EbicsException>(() =>
                        service.DownloadFinancialStatement(EbicsAccountStatementType.camt052, DateTime.Today, DateTime.Today));

                    foreach (var exception in new[] { unmapped, nullMapped, statement })
                    {
                        Assert.Equal("UnsupportedOrderType", exception.LocalizableMessage.TranslationKey);
                        Assert.False(exception.IsRecoverable);
                    }
                    // Nothing was sent.
                    Assert.False(Directory.Exists(Path.Combine(bed.BankFolder, "upload")));
                }
            }
        }

        [Fact]
        public void DisposeRemovesTheTemporaryKeyFile()
        {
            using (var bed = new EbicsTestBed())
            {
                var configuration = bed.CreateConfiguration();
                var keyFile = Path.Combine(bed.TemporaryPath, "user.smb");

                // The service is not wrapped in using, so the file can be checked between creation
                // and disposal.
                var service = EbicsServiceFactory.GetEbicsService(configuration, bed.TemporaryPath);
                Assert.Equal(configuration.SecurityFile, File.ReadAllBytes(keyFile));
                service.Dispose();

                Assert.False(File.Exists(keyFile));
            }
        }
    }
}
