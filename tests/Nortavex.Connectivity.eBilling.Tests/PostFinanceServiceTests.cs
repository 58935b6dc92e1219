using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Nortavex.Connectivity.eBilling.PostFinance;
using Xunit;

namespace Nortavex.Connectivity.eBilling.Tests
{
    public class PostFinanceServiceTests : IDisposable
    {
        /// <summary>
        /// The service receives these IDs, and the tests reuse ServiceLock when they take the lock
        /// or wait for its release, so both places must keep the same value.
        /// </summary>
        private const long Company = 5;
        private const long ServiceLock = 902;
        private readonly StandIn standIn = new StandIn();
        private readonly InMemoryProtocol protocol = new InMemoryProtocol();

        // Invoice 1 goes to the network's eBill account, 2 to an unknown one, 3 names another
        // transaction and 4 is not XML.
        private readonly Generator generator = new Generator((id, transactionID) =>
            id == 2 ? Generator.PostFinanceBill("41199999999999999", transactionID)
            : id == 3 ? Generator.PostFinanceBill(StandIn.Receiver, "other")
            : id == 4 ? "not xml"
            : Generator.PostFinanceBill(StandIn.Receiver, transactionID));

        public void Dispose()
        {
            this.standIn.Dispose();
        }

        private PostFinanceService Create(string password = StandIn.Password)
        {
            return this.Create(Credentials.Of(StandIn.User, password));
        }

        private PostFinanceService Create(ICredentialsProvider credentials)
        {
            return new PostFinanceService(this.protocol, credentials, this.generator, Wait.Xml(
                "<ServiceDescription><Location UploadURL=\"" + this.standIn.Url + "postfinance/upload\" DownloadURL=\"" + this.standIn.Url + "postfinance/download\"/>"
                + "<Credentials BillerID=\"" + StandIn.BillerId + "\"/></ServiceDescription>"), Company, ServiceLock);
        }

        [Fact]
        public void UploadInvoice_UploadsTheBillAndSavesItAsSent()
        {
            this.Create().UploadInvoice(1);

            EBillInvoice row = this.protocol.Row(1);
            // The service picks the transaction ID. The test expects the PF1 prefix, and it
            // expects the saved bytes to contain that same ID, which the generator wrote into the
            // bill.
            Assert.StartsWith("PF1", row.identifier);
            Assert.Equal(InvoiceStatus.Sent, row.status);
            Assert.Contains("<TransactionID>" + row.identifier + "</TransactionID>", Encoding.UTF8.GetString(row.data));
        }

        [Fact]
        public void UploadInvoice_OfAFileTheServiceRefuses_SavesItAsFaulted()
        {
            this.Create().UploadInvoice(4);

            Assert.Equal(InvoiceStatus.Faulted, this.protocol.Row(4).status);
        }

        [Fact]
        public void UploadInvoice_WithAWrongPassword_ThrowsAndSavesNothing()
        {
            // On the synchronous path a login failure is thrown as EBillerException with a fixed
            // message prefix, and the table stays empty.
            var ex = Assert.Throws<EBillerException>(() => this.Create("wrong").UploadInvoice(1));

            Assert.StartsWith("Exception while sending invoice. Message: ", ex.Message);
            Assert.Empty(this.protocol.Rows);
        }

        /// <summary>
        /// Each case pairs the dictionary handed to Credentials with the exact message expected. A
        /// null dictionary means no credentials were supplied; the other two cases each lack one of
        /// the two fields.
        /// </summary>
        public static IEnumerable<object[]> UnusableCredentials()
        {
            yield return new object[] { null, "Credentials are not provided" };
            yield return new object[] { new Dictionary<string, object> { { "password", Credentials.Secure("p") } }, "Required field [username] is null or empty" };
            yield return new object[] { new Dictionary<string, object> { { "username", Credentials.Secure("u") } }, "Required field [passsword] is null or empty" };
        }

        [Theory]
        [MemberData(nameof(UnusableCredentials))]
        public void GetInvoiceStatuses_WithUnusableCredentials_Throws(Dictionary<string, object> credentials, string message)
        {
            // The exception text is compared in full, so any change of wording in the service
            // breaks these cases.
            var ex = Assert.Throws<LocalizableException>(() => this.Create(new Credentials(credentials)).GetInvoiceStatuses(new long[] { 1 }));

            Assert.Equal(message, ex.Message);
        }

        [Fact]
        public void GetInvoiceStatuses_WithACertificate_IsNotSupported()
        {
            // GetCredentials hands back the dictionary itself, so the certificate is added next to
            // the username and password.
            var credentials = Credentials.Of(StandIn.User, StandIn.Password).GetCredentials();
            credentials.Add("certificate", new X509Certificate2());

            // A certificate among the credentials is expected to end in NotImplementedException
            // rather than a login.
            Assert.Throws<NotImplementedException>(() => this.Create(new Credentials(credentials)).GetInvoiceStatuses(new long[] { 1 }));
        }

        [Fact]
        public void UploadInvoiceAsync_ReportsSentAndStoresIt()
        {
            PostFinanceService service = this.Create();

            // The handler is attached before the upload starts, so the event cannot be missed.
            // Wait.For gives up after 20 seconds.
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
            PostFinanceService service = this.Create("wrong");

            var e = Wait.For<UploadInvoiceCompletedEventArgs>(done =>
            {
                service.UploadInvoiceCompleted += (s, args) => done(args);
                service.UploadInvoiceAsync(1);
            });

            // A failed login is not thrown on this path. It comes back through the event as result
            // Faulted with a LocalizableException keyed EBillServiceIncorrectCredentials, while
            // the row saved for the invoice keeps status Created.
            Assert.Equal(InvoiceStatus.Faulted, e.Result);
            Assert.Equal("EBillServiceIncorrectCredentials", Assert.IsType<LocalizableException>(e.Error).LocalizableMessage.TranslationKey);
            Assert.Equal(InvoiceStatus.Created, this.protocol.Row(1).status);
        }

        [Fact]
        public void UpdateAllInvoices_TakesTheReportsAndTheProcessingProtocols()
        {
            PostFinanceService service = this.Create();
            foreach (long id in new long[] { 1, 2, 3 })
                service.UploadInvoice(id);

            service.UpdateAllInvoices();

            // Expected outcomes: invoice 1 to the known account becomes Confirmed, invoice 2 to
            // the unknown account becomes Rejected, and invoice 3, whose bill names another
            // transaction, becomes Faulted with an NOK_Result answer stored as its responseData.
            Assert.Equal(InvoiceStatus.Confirmed, this.protocol.Row(1).status);
            // For the confirmed bill, the stored response is expected to equal the uploaded bytes.
            Assert.Equal(this.protocol.Row(1).data, this.protocol.Row(1).responseData);
            Assert.Equal(InvoiceStatus.Rejected, this.protocol.Row(2).status);
            Assert.Equal(InvoiceStatus.Faulted, this.protocol.Row(3).status);
            Assert.Contains("NOK_Result", Encoding.UTF8.GetString(this.protocol.Row(3).responseData));
        }

        [Fact]
        public void GetStatus_GivesTheStatusOfTheInvoicesLastUpload()
        {
            PostFinanceService service = this.Create();
            // Only the upload runs before GetStatus, yet the bill to the unknown account is
            // already expected to read Rejected.
            service.UploadInvoice(2);

            Assert.Equal(InvoiceStatus.Rejected, service.GetStatus(2));
        }

        [Fact]
        public void GetInvoiceStatusesAsync_ReportsTheStatusesAndReleasesTheLock()
        {
            PostFinanceService service = this.Create();
            service.UploadInvoice(1);
            service.UploadInvoice(2);

            var e = Wait.For<GetInvoiceStatusesCompletedEventArgs>(done =>
            {
                service.GetInvoiceStatusesCompleted += (s, args) => done(args);
                service.GetInvoiceStatusesAsync(new long[] { 1, 2 });
            });

            Assert.Null(e.Error);
            Assert.Equal(InvoiceStatus.Confirmed, e.Result[1]);
            Assert.Equal(InvoiceStatus.Rejected, e.Result[2]);
            // The lock is checked by polling for up to 5 seconds after the event, not by a single
            // look.
            Assert.True(this.SpinWaitUnlocked());
        }

        [Fact]
        public void GetInvoiceStatusesAsync_WithAWrongPassword_ReportsIncorrectCredentialsAndReleasesTheLock()
        {
            PostFinanceService service = this.Create("wrong");

            var e = Wait.For<GetInvoiceStatusesCompletedEventArgs>(done =>
            {
                service.GetInvoiceStatusesCompleted += (s, args) => done(args);
                service.GetInvoiceStatusesAsync(new long[] { 1 });
            });

            Assert.Equal("EBillServiceIncorrectCredentials", Assert.IsType<LocalizableException>(e.Error).LocalizableMessage.TranslationKey);
            Assert.True(this.SpinWaitUnlocked());
        }

        [Fact]
        public void UpdateAllInvoicesAsync_UpdatesTheInvoicesAndReleasesTheLock()
        {
            PostFinanceService service = this.Create();
            service.UploadInvoice(3);

            var e = Wait.For<AsyncCompletedEventArgs>(done =>
            {
                service.UpdateAllInvoicesCompleted += (s, args) => done(args);
                service.UpdateAllInvoicesAsync();
            });

            Assert.Null(e.Error);
            Assert.Equal(InvoiceStatus.Faulted, this.protocol.Row(3).status);
            Assert.True(this.SpinWaitUnlocked());
        }

        [Fact]
        public void UpdateAllInvoicesAsync_WhileTheServiceIsLocked_ThrowsAlreadyInProgress()
        {
            // With the lock already held in the table, the new service finds another run in
            // progress.
            this.protocol.LockService(ServiceLock);

            // The refusal is thrown by the call itself and is not delivered through
            // UpdateAllInvoicesCompleted.
            var ex = Assert.Throws<LocalizableException>(() => this.Create().UpdateAllInvoicesAsync());

            Assert.Equal("EBillServiceAlreadyAsyncAction", ex.LocalizableMessage.TranslationKey);
        }

        /// <summary>
        /// Returns true once the table no longer holds ServiceLock, or false if it is still held
        /// after 5 seconds.
        /// </summary>
        private bool SpinWaitUnlocked()
        {
            return System.Threading.SpinWait.SpinUntil(() => !this.protocol.IsServiceLocked(ServiceLock), TimeSpan.FromSeconds(5));
        }
    }
}
