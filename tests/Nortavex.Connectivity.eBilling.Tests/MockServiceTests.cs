/*
 * Exercises MockService over an in-memory protocol and a temporary save folder. Each test instance
 * creates a fresh folder and a service whose Generator turns an invoice id and identifier into a
 * tiny XML; Dispose deletes the folder. Uploads write that XML file and store a Sent row in the
 * protocol. Async calls are awaited through Wait.For, which hands the completed event's arguments
 * back to the test. Status calls read and update the protocol rows, and lock 900 is the service
 * lock the async status call must find free and release afterwards.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Text;
using Xunit;

namespace Nortavex.Connectivity.eBilling.Tests
{
    public class MockServiceTests : IDisposable
    {
        /// <summary>
        /// The company id expected on every stored row.
        /// </summary>
        private const long Company = 3;
        /// <summary>
        /// Id of the service-wide lock in the protocol.
        /// </summary>
        private const long ServiceLock = 900;
        /// <summary>
        /// A unique folder per test instance. It ends in a separator because file paths are built
        /// by plain concatenation with it.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), "ebill-mock-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        private readonly InMemoryProtocol protocol = new InMemoryProtocol();
        private readonly MockService service;

        public MockServiceTests()
        {
            Directory.CreateDirectory(this.folder);
            // The default generator echoes the identifier into the XML, so the written file can be
            // matched against its row.
            this.service = this.Create(new Generator((id, identifier) => "<Invoice Id=\"" + identifier + "\"/>"));
        }

        public void Dispose()
        {
            Directory.Delete(this.folder, true);
        }

        /// <summary>
        /// Services made here share the protocol, credentials, folder, company and lock id; only
        /// the generator differs.
        /// </summary>
        private MockService Create(Generator generator)
        {
            return new MockService(this.protocol, Credentials.Of("u", "p"), generator,
                Wait.Xml("<ServiceDescription generator=\"sixpaynet\"><Location SaveFolder=\"" + this.folder + "\"/></ServiceDescription>"), Company, ServiceLock);
        }

        [Fact]
        public void UploadInvoice_WritesTheXmlToTheSaveFolderAndSavesTheInvoiceAsSent()
        {
            this.service.UploadInvoice(42);

            EBillInvoice row = this.protocol.Row(42);
            // The identifier begins with MOCK, the invoice id and a hyphen.
            Assert.StartsWith("MOCK42-", row.identifier);
            Assert.Equal(InvoiceStatus.Sent, row.status);
            Assert.Equal(Company, row.companyId);
            Assert.Equal("<Invoice Id=\"" + row.identifier + "\"/>", File.ReadAllText(this.folder + row.identifier + ".xml", Encoding.UTF8));
        }

        [Fact]
        public void UploadInvoiceAsync_ReportsTheResultAndBalancesTheOutgoingCount()
        {
            // The handler is added before the async call starts, so an event raised at once is
            // still caught.
            var e = Wait.For<UploadInvoiceCompletedEventArgs>(done =>
            {
                this.service.UploadInvoiceCompleted += (s, args) => done(args);
                this.service.UploadInvoiceAsync(5);
            });

            Assert.Null(e.Error);
            Assert.Equal(5, e.InvoiceID);
            Assert.Equal(InvoiceStatus.Sent, e.Result);
            // The outgoing count is back to 0 once the upload has completed.
            Assert.Equal(0, this.service.NumberOfOutgoingInvoices);
        }

        [Fact]
        public void UploadInvoiceAsync_WhenTheSendFails_ReportsFaultedWithTheError()
        {
            // A generator that throws makes the send fail. The error arrives as an
            // EBillerException with the original message appended, and no row is stored.
            MockService failing = this.Create(new Generator((id, identifier) => { throw new InvalidOperationException("no invoice data"); }));

            var e = Wait.For<UploadInvoiceCompletedEventArgs>(done =>
            {
                failing.UploadInvoiceCompleted += (s, args) => done(args);
                failing.UploadInvoiceAsync(6);
            });

            Assert.Equal(InvoiceStatus.Faulted, e.Result);
            Assert.IsType<EBillerException>(e.Error);
            Assert.Equal("Exception while sending invoice. Message: no invoice data", e.Error.Message);
            Assert.Empty(this.protocol.Rows);
        }

        [Fact]
        public void UploadInvoiceAsync_WhenTheInvoiceIsNotLocked_ThrowsItemLocked()
        {
            // When invoices report as not locked, the call throws at once, before counting an
            // outgoing invoice or storing a row.
            this.protocol.InvoicesLocked = false;

            var ex = Assert.Throws<LocalizableException>(() => this.service.UploadInvoiceAsync(7));

            Assert.Equal("ItemLocked", ex.LocalizableMessage.TranslationKey);
            Assert.Equal(0, this.service.NumberOfOutgoingInvoices);
            Assert.Empty(this.protocol.Rows);
        }

        [Fact]
        public void GetStatus_MovesTheInvoiceOnAndStoresTheStatus()
        {
            this.service.UploadInvoice(8);

            InvoiceStatus status = this.service.GetStatus(8);

            // The mock may move the invoice to any of these statuses. The test accepts each and
            // checks only that the protocol stores the one returned.
            Assert.Contains(status, new[] { InvoiceStatus.Sent, InvoiceStatus.Signed, InvoiceStatus.Returned, InvoiceStatus.Delivered, InvoiceStatus.Rejected });
            Assert.Equal(status, this.protocol.Row(8).status);
        }

        [Fact]
        public void GetStatus_OfAnInvoiceSentByAnotherInstance_ThrowsEBillerException()
        {
            this.service.UploadInvoice(9);
            // A second service on the same protocol did not send invoice 9 itself, and its status
            // query throws.
            MockService other = this.Create(new Generator((id, identifier) => ""));

            Assert.Throws<EBillerException>(() => other.GetStatus(9));
        }

        [Fact]
        public void GetInvoiceStatuses_GivesTheStoredStatusesAndNullForNoIDs()
        {
            this.service.UploadInvoice(10);

            var statuses = this.service.GetInvoiceStatuses(new long[] { 10 });

            Assert.Equal(this.protocol.Row(10).status, statuses[10]);
            // A null id list yields null rather than an empty result.
            Assert.Null(this.service.GetInvoiceStatuses(null));
        }

        [Fact]
        public void GetInvoiceStatusesAsync_ReportsTheStatusesAndReleasesTheLock()
        {
            this.service.UploadInvoice(11);

            var e = Wait.For<GetInvoiceStatusesCompletedEventArgs>(done =>
            {
                this.service.GetInvoiceStatusesCompleted += (s, args) => done(args);
                this.service.GetInvoiceStatusesAsync(new long[] { 11 });
            });

            Assert.Null(e.Error);
            Assert.Equal(this.protocol.Row(11).status, e.Result[11]);
            // The service lock is free again after completion.
            Assert.False(this.protocol.IsServiceLocked(ServiceLock));
        }

        [Fact]
        public void GetInvoiceStatusesAsync_WhileTheServiceIsLocked_ThrowsAlreadyInProgress()
        {
            // Holding the lock beforehand makes the async call refuse to start.
            this.protocol.LockService(ServiceLock);

            var ex = Assert.Throws<LocalizableException>(() => this.service.GetInvoiceStatusesAsync(new long[] { 1 }));

            Assert.Equal("EBillServiceAlreadyAsyncAction", ex.LocalizableMessage.TranslationKey);
        }

        [Fact]
        public void UpdateAllInvoicesAsync_UpdatesAndReportsCompletion()
        {
            this.service.UploadInvoice(12);

            var e = Wait.For<AsyncCompletedEventArgs>(done =>
            {
                this.service.UpdateAllInvoicesCompleted += (s, args) => done(args);
                this.service.UpdateAllInvoicesAsync();
            });

            // Only the absence of an error is checked here.
            Assert.Null(e.Error);
        }
    }
}
