/*
 * Shared test bed for the e-bill service tests. StandIn runs a local server that hosts both
 * networks. Credentials, Generator and InMemoryProtocol implement the interfaces the services take
 * for login data, invoice XML and persistence. Wait turns completion events into blocking calls
 * and parses service descriptions. A service under test saves and updates rows and takes its lock
 * through the same InMemoryProtocol instance that the test inspects afterwards, and that instance
 * guards all of its state with a single lock on the rows list, because asynchronous service calls
 * reach it from other threads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;
using EBillingStandIn;
using Nortavex.Connectivity.eBilling.Interfaces;

namespace Nortavex.Connectivity.eBilling.Tests
{
    /// <summary>
    /// The e-bill stand-in server on a free 127.0.0.1 port, with one account, one biller and one
    /// receiver that takes invoices.
    /// </summary>
    public sealed class StandIn : IDisposable
    {
        /// <summary>
        /// The account, biller and receiver both networks know. Receiver is the only address that
        /// takes invoices.
        /// </summary>
        public const string User = "biller";
        public const string Password = "secret";
        public const string BillerId = "41010000000000001";
        public const string Receiver = "41100000000000001";

        public StandIn()
        {
            // Binding to port 0 makes the OS pick a free loopback port. The probe is stopped again
            // so the server can listen on that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            // The URL ends in a slash, so tests append paths such as dws or postfinance/upload
            // directly.
            this.Url = "http://127.0.0.1:" + port + "/";
            // Both networks share one login. The PostFinance network also checks the biller ID.
            this.Server = new EBillingServer(this.Url,
                new SixPaynetNetwork(User, Password, new[] { Receiver }),
                new PostFinanceNetwork(User, Password, BillerId, new[] { Receiver }));
            this.Server.Start();
        }

        public string Url { get; private set; }

        public EBillingServer Server { get; private set; }

        public void Dispose()
        {
            this.Server.Dispose();
        }
    }

    /// <summary>
    /// Returns whatever dictionary it was constructed with, including null, which the tests use for
    /// absent credentials.
    /// </summary>
    public class Credentials : ICredentialsProvider
    {
        private readonly Dictionary<string, object> values;

        public Credentials(Dictionary<string, object> values)
        {
            this.values = values;
        }

        public static Credentials Of(string user, string password)
        {
            return new Credentials(new Dictionary<string, object> { { "username", Secure(user) }, { "password", Secure(password) } });
        }

        /// <summary>
        /// Appends the text to a SecureString one character at a time. A null text throws when
        /// foreach starts.
        /// </summary>
        public static SecureString Secure(string text)
        {
            var secure = new SecureString();
            foreach (char c in text)
                secure.AppendChar(c);
            return secure;
        }

        /// <summary>
        /// Returns the stored dictionary itself, so changes a caller makes to it are seen by this
        /// provider.
        /// </summary>
        public Dictionary<string, object> GetCredentials()
        {
            return this.values;
        }
    }

    /// <summary>
    /// Makes the invoice XML from the invoice ID and the identifier it is sent under.
    /// </summary>
    public class Generator : IEBillInvoiceXMLGenerator
    {
        /// <summary>
        /// Maps the invoice ID and the identifier the service chose to the XML text.
        /// </summary>
        private readonly Func<long, string, string> xml;

        public Generator(Func<long, string, string> xml)
        {
            this.xml = xml;
        }

        public byte[] GetInvoiceXML(long InvoiceID, string identifier)
        {
            // Encoded as UTF-8, which is the encoding the tests use to decode saved data.
            return Encoding.UTF8.GetBytes(this.xml(InvoiceID, identifier));
        }

        /// <summary>
        /// An XML-FSCM-INVOICE-2003A interchange to the receiver, with or without its INVOICE.
        /// </summary>
        public static string SixPaynetInvoice(string receiver, string icRef, bool withInvoice = true)
        {
            // The receiver Pid and IC-Ref come from the arguments. With withInvoice false the
            // INVOICE element is left out, so the interchange carries no invoice.
            return "<?xml version=\"1.0\" encoding=\"UTF-8\"?><XML-FSCM-INVOICE-2003A><INTERCHANGE><IC-SENDER><Pid>41010000000000001</Pid></IC-SENDER>"
                + "<IC-RECEIVER><Pid>" + receiver + "</Pid></IC-RECEIVER><IC-Ref>" + icRef + "</IC-Ref></INTERCHANGE>"
                + (withInvoice ? "<INVOICE Type=\"EFD\"/>" : "") + "</XML-FSCM-INVOICE-2003A>";
        }

        /// <summary>
        /// A PostFinance bill envelope to the eBill account, under the transaction ID.
        /// </summary>
        public static string PostFinanceBill(string account, string transactionID)
        {
            // The transaction ID is written twice, as TransactionID in DeliveryInfo and as the
            // bill's DocumentID.
            return "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Envelope><Body><DeliveryInfo><BillerID>" + StandIn.BillerId + "</BillerID>"
                + "<eBillAccountID>" + account + "</eBillAccountID><TransactionID>" + transactionID + "</TransactionID></DeliveryInfo>"
                + "<Bill><Header><DocumentID>" + transactionID + "</DocumentID></Header></Bill></Body></Envelope>";
        }
    }

    /// <summary>
    /// Keeps the exchanged invoices in memory, one row per upload, the way the suite's table does.
    /// </summary>
    public class InMemoryProtocol : IEBillServiceDataProtocol
    {
        /// <summary>
        /// The rows list is the single lock object for both rows and lockedServices.
        /// </summary>
        private readonly List<EBillInvoice> rows = new List<EBillInvoice>();
        private readonly HashSet<long> lockedServices = new HashSet<long>();

        /// <summary>
        /// IsInvoiceLocked returns this one flag for every invoice ID; it starts as true.
        /// </summary>
        public bool InvoicesLocked = true;

        public List<EBillInvoice> Rows
        {
            // Returns a copy, so callers can enumerate it while service threads keep adding rows.
            get { lock (this.rows) return this.rows.ToList(); }
        }

        public bool IsServiceLocked(long serviceLockId)
        {
            lock (this.rows) return this.lockedServices.Contains(serviceLockId);
        }

        public EBillInvoice Row(long invoiceID)
        {
            // Takes the last matching row, which is the most recent upload of that invoice. Linq's
            // Last throws InvalidOperationException when none matches.
            lock (this.rows) return this.rows.Last(r => r.invoiceID == invoiceID);
        }

        public bool IsInvoiceLocked(long invoiceId)
        {
            return this.InvoicesLocked;
        }

        public string GetLastIdentifier(long invoiceID)
        {
            return this.Row(invoiceID).identifier;
        }

        public EBillInvoice GetInvoice(long companyId, string identifier)
        {
            lock (this.rows)
            {
                List<EBillInvoice> found = this.rows.Where(r => r.companyId == companyId && r.identifier == identifier).ToList();
                // Exactly one row must match the company and identifier. For no match or for
                // duplicates it throws EBillerException with the count.
                if (found.Count != 1)
                    throw new EBillerException("There are " + found.Count + " records with such identifier and companyId");
                return found[0];
            }
        }

        public long GetInvoiceIDByIdentifier(long companyId, string identifier)
        {
            lock (this.rows)
            {
                EBillInvoice row = this.rows.FirstOrDefault(r => r.companyId == companyId && r.identifier == identifier);
                // Returns 0 when no row matches.
                return row == null ? 0 : row.invoiceID;
            }
        }

        public void SaveInvoice(EBillInvoice invoiceData)
        {
            lock (this.rows) this.rows.Add(invoiceData);
        }

        public void UpdateInvoice(long companyId, string identifier, EBillInvoice newData)
        {
            // An update whose invoiceID is 0 is dropped without error; 0 is also what
            // GetInvoiceIDByIdentifier gives for an unknown identifier.
            if (newData.invoiceID == 0)
                return;
            // GetInvoice takes the lock on its own and throws unless exactly one row matches.
            EBillInvoice row = this.GetInvoice(companyId, identifier);
            lock (this.rows)
            {
                row.identifier = newData.identifier;
                row.invoiceID = newData.invoiceID;
                row.status = newData.status;
                // Null data or responseData keep the row's current values, while identifier, ID
                // and status are always overwritten.
                if (newData.data != null)
                    row.data = newData.data;
                if (newData.responseData != null)
                    row.responseData = newData.responseData;
            }
        }

        public void UpdateStatus(long companyId, string identifier, InvoiceStatus newStatus)
        {
            EBillInvoice row = this.GetInvoice(companyId, identifier);
            lock (this.rows) row.status = newStatus;
        }

        public Dictionary<long, InvoiceStatus> GetLastInvoiceStatuses(long companyId, long[] invoiceIds)
        {
            lock (this.rows)
            {
                // Groups rows by invoice ID and takes the status of the row added last. IDs
                // without any row are missing from the result rather than mapped to a default.
                return this.rows.Where(r => r.companyId == companyId && invoiceIds.Contains(r.invoiceID))
                    .GroupBy(r => r.invoiceID).ToDictionary(g => g.Key, g => g.Last().status);
            }
        }

        public bool LockService(long ServiceLockId)
        {
            // HashSet.Add returns false if the ID is already held, so a second LockService fails
            // at once instead of waiting.
            lock (this.rows) return this.lockedServices.Add(ServiceLockId);
        }

        public void UnLockService(long ServiceLockId)
        {
            lock (this.rows) this.lockedServices.Remove(ServiceLockId);
        }
    }

    public static class Wait
    {
        /// <summary>
        /// Runs <paramref name="start"/> and waits (at most 20 s) for the event args it hands on.
        /// </summary>
        public static T For<T>(Action<Action<T>> start) where T : class
        {
            // start receives a callback that stores the args and sets the event. It may be called
            // from another thread, and result is read only after WaitOne returns.
            T result = null;
            var done = new ManualResetEvent(false);
            start(e => { result = e; done.Set(); });
            // If the callback is never called within 20 seconds, a TimeoutException is thrown.
            if (!done.WaitOne(TimeSpan.FromSeconds(20)))
                throw new TimeoutException("The completion event did not come");
            return result;
        }

        public static XmlDocument Xml(string text)
        {
            var document = new XmlDocument();
            // LoadXml throws XmlException on malformed text.
            document.LoadXml(text);
            return document;
        }
    }
}
