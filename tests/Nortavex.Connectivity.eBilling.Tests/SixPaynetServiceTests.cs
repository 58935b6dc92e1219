using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using Nortavex.Connectivity.eBilling.SixPaynet;
using Xunit;

namespace Nortavex.Connectivity.eBilling.Tests
{
    public class SixPaynetServiceTests : IDisposable
    {
        /// <summary>
        /// The service receives these IDs, and the tests reuse ServiceLock when they wait for the
        /// lock to be released.
        /// </summary>
        private const long Company = 4;
        private const long ServiceLock = 901;
        private readonly StandIn standIn = new StandIn();
        private readonly InMemoryProtocol protocol = new InMemoryProtocol();

        // Invoice 1 goes to the network's receiver, 2 to an unknown one, 3 lacks its INVOICE and 4
        // is no invoice interchange at all.
        private readonly Generator generator = new Generator((id, icRef) =>
            id == 2 ? Generator.SixPaynetInvoice("41199999999999999", icRef)
            : id == 3 ? Generator.SixPaynetInvoice(StandIn.Receiver, icRef, false)
            : id == 4 ? "<?xml version=\"1.0\"?><ORDER><IC-Ref>" + icRef + "</IC-Ref></ORDER>"
            : Generator.SixPaynetInvoice(StandIn.Receiver, icRef));

        public void Dispose()
        {
            this.standIn.Dispose();
        }

        private SixPaynetService Create(string password = StandIn.Password)
        {
            return this.Create(Credentials.Of(StandIn.User, password));
        }

        private SixPaynetService Create(ICredentialsProvider credentials)
        {
            return new SixPaynetService(this.protocol, credentials, this.generator,
                Wait.Xml("<ServiceDescription><Location URL=\"" + this.standIn.Url + "dws\"/></ServiceDescription>"), Company, ServiceLock);
        }

        [Fact]
        public void UploadInvoice_DeliversTheShipmentAndMarksTheInvoiceSent()
        {
            this.Create().UploadInvoice(1);

            EBillInvoice row = this.protocol.Row(1);
            // The service picks the identifier. The test expects the SPN prefix, and it expects
            // the generator to have written the same identifier into the IC-Ref element.
            Assert.StartsWith("SPN", row.identifier);
            Assert.Equal(InvoiceStatus.Sent, row.status);
            Assert.Equal(row.data, this.standIn.Server.SixPaynet.Delivered.Values.Single());
            Assert.Contains("<IC-Ref>" + row.identifier + "</IC-Ref>", Encoding.UTF8.GetString(row.data));
        }

        [Fact]
        public void UploadInvoice_WithAWrongPassword_ThrowsAndLeavesTheInvoiceCreated()
        {
            var ex = Assert.Throws<EBillerException>(() => this.Create("wrong").UploadInvoice(1));

            Assert.StartsWith("Exception while uploading invoice. Message: ", ex.Message);
            Assert.Equal(InvoiceStatus.Created, this.protocol.Row(1).status);
            Assert.Empty(this.standIn.Server.SixPaynet.Delivered);
        }

        [Fact]
        public void UploadInvoice_WithoutUsableCredentials_Fails()
        {
            // A null dictionary is reported with the translation key
            // EBillServiceCredentialsNotProvided.
            var none = Assert.Throws<LocalizableException>(() => this.Create(new Credentials(null)).UploadInvoice(1));
            Assert.Equal("EBillServiceCredentialsNotProvided", none.LocalizableMessage.TranslationKey);

            // An empty dictionary has neither a username nor a certificate, and that case is
            // expected to end in NotImplementedException.
            Assert.Throws<NotImplementedException>(() => this.Create(new Credentials(new Dictionary<string, object>())).UploadInvoice(1));
        }

        [Fact]
        public void UploadInvoiceAsync_ReportsSentAndStoresIt()
        {
            SixPaynetService service = this.Create();

            var e = Wait.For<UploadInvoiceCompletedEventArgs>(done =>
            {
                service.UploadInvoiceCompleted += (s, args) => done(args);
                service.UploadInvoiceAsync(1);
            });

            Assert.Null(e.Error);
            Assert.Equal(InvoiceStatus.Sent, e.Result);
            Assert.Equal(InvoiceStatus.Sent, this.protocol.Row(1).status);
            // After completion, no invoice is expected to remain counted as outgoing.
            Assert.Equal(0, service.NumberOfOutgoingInvoices);
        }

        [Fact]
        public void UploadInvoiceAsync_WithAWrongPassword_ReportsIncorrectCredentials()
        {
            SixPaynetService service = this.Create("wrong");

            var e = Wait.For<UploadInvoiceCompletedEventArgs>(done =>
            {
                service.UploadInvoiceCompleted += (s, args) => done(args);
                service.UploadInvoiceAsync(1);
            });

            // A failed login comes back through the event, not as a thrown exception. Both the
            // reported result and the saved row are Faulted.
            Assert.Equal(InvoiceStatus.Faulted, e.Result);
            Assert.Equal("EBillServiceIncorrectCredentials", Assert.IsType<LocalizableException>(e.Error).LocalizableMessage.TranslationKey);
            Assert.Equal(InvoiceStatus.Faulted, this.protocol.Row(1).status);
        }

        [Fact]
        public void GetInvoiceStatuses_TakesTheNetworksAnswersAndConfirmsOnlyTheGoodOnes()
        {
            SixPaynetService service = this.Create();
            foreach (long id in new long[] { 1, 2, 3, 4 })
                service.UploadInvoice(id);

            Dictionary<long, InvoiceStatus> statuses = service.GetInvoiceStatuses(new long[] { 1, 2, 3, 4 });

            // Expected outcomes: the interchange to the known receiver is Confirmed and the one to
            // the unknown receiver is Rejected. The interchange lacking its INVOICE and the ORDER
            // document are both Faulted.
            Assert.Equal(InvoiceStatus.Confirmed, statuses[1]);
            Assert.Equal(InvoiceStatus.Rejected, statuses[2]);
            Assert.Equal(InvoiceStatus.Faulted, statuses[3]);
            Assert.Equal(InvoiceStatus.Faulted, statuses[4]);
            // The confirmation document from the network is stored as the confirmed row's
            // responseData.
            Assert.Contains("XML-FSCM-CONFIRMATION-2003A", Encoding.UTF8.GetString(this.protocol.Row(1).responseData));
            // The confirmed answer has left the network's list; the other three are still there.
            Assert.Equal(3, this.standIn.Server.SixPaynet.Listed);
        }

        [Fact]
        public void GetStatus_GivesTheStatusOfTheInvoicesLastUpload()
        {
            SixPaynetService service = this.Create();
            service.UploadInvoice(2);

            // Only the upload runs before GetStatus, yet the interchange to the unknown receiver
            // is already expected to read Rejected.
            Assert.Equal(InvoiceStatus.Rejected, service.GetStatus(2));
        }

        [Fact]
        public void GetInvoiceStatusesAsync_ReportsTheStatusesAndReleasesTheLock()
        {
            SixPaynetService service = this.Create();
            service.UploadInvoice(1);

            var e = Wait.For<GetInvoiceStatusesCompletedEventArgs>(done =>
            {
                service.GetInvoiceStatusesCompleted += (s, args) => done(args);
                service.GetInvoiceStatusesAsync(new long[] { 1 });
            });

            Assert.Null(e.Error);
            Assert.Equal(InvoiceStatus.Confirmed, e.Result[1]);
            Assert.True(SpinWaitUnlocked(ServiceLock));
        }

        [Fact]
        public void GetInvoiceStatusesAsync_WithNothingListed_ReportsNoStatuses()
        {
            SixPaynetService service = this.Create();

            var e = Wait.For<GetInvoiceStatusesCompletedEventArgs>(done =>
            {
                service.GetInvoiceStatusesCompleted += (s, args) => done(args);
                service.GetInvoiceStatusesAsync(new long[] { 1 });
            });

            Assert.Null(e.Error);
            // With no answers, the event carries a null Result rather than an empty dictionary,
            // and no error.
            Assert.Null(e.Result);
        }

        [Fact]
        public void UpdateAllInvoicesAsync_UpdatesTheInvoicesAndReleasesTheLock()
        {
            SixPaynetService service = this.Create();
            // Invoice 3 lacks its INVOICE element, so the update is expected to mark it Faulted.
            service.UploadInvoice(3);

            var e = Wait.For<AsyncCompletedEventArgs>(done =>
            {
                service.UpdateAllInvoicesCompleted += (s, args) => done(args);
                service.UpdateAllInvoicesAsync();
            });

            Assert.Null(e.Error);
            Assert.Equal(InvoiceStatus.Faulted, this.protocol.Row(3).status);
            Assert.True(SpinWaitUnlocked(ServiceLock));
        }

        [Fact]
        public void UpdateAllInvoicesAsync_WithAWrongPassword_ReportsIncorrectCredentials()
        {
            // A failed login during the update is reported through the event, and the lock must
            // still be released afterwards.
            SixPaynetService service = this.Create("wrong");

            var e = Wait.For<AsyncCompletedEventArgs>(done =>
            {
                service.UpdateAllInvoicesCompleted += (s, args) => done(args);
                service.UpdateAllInvoicesAsync();
            });

            Assert.Equal("EBillServiceIncorrectCredentials", Assert.IsType<LocalizableException>(e.Error).LocalizableMessage.TranslationKey);
            Assert.True(SpinWaitUnlocked(ServiceLock));
        }

        /// <summary>
        /// Returns true once the table no longer holds the given lock, or false if it is still held
        /// after 5 seconds.
        /// </summary>
        private bool SpinWaitUnlocked(long serviceLock)
        {
            return System.Threading.SpinWait.SpinUntil(() => !this.protocol.IsServiceLocked(serviceLock), TimeSpan.FromSeconds(5));
        }
    }
}
