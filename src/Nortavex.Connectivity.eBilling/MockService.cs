/*
 * Simulates an e-billing provider without any network. Uploads write the generated invoice XML to
 * a configured folder and record a Sent status in an in-memory dictionary keyed by a generated
 * identifier. Status queries advance those statuses at random and write them back through the data
 * protocol. The dictionary lives only in this instance, so only invoices sent through it can be
 * updated or queried here. The Async variants run on the caller's thread and raise the base class
 * completion events before returning.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.ComponentModel;
using Nortavex.Connectivity.eBilling.Interfaces;
using System.IO;

namespace Nortavex.Connectivity.eBilling
{
    [Obsolete("CR 41494")]
    public sealed class MockService : EBillService
    {
        /// <summary>
        /// Maps each identifier to its current simulated status; SendInvoice adds entries and
        /// updateMockInvoice changes them.
        /// </summary>
        private Dictionary<String, InvoiceStatus> mockInvoices;
        private Random rand;

        private Dictionary<string, Object> cred;
        private string destination;

        public MockService(IEBillServiceDataProtocol protocol, ICredentialsProvider provider, IEBillInvoiceXMLGenerator generator, XmlDocument description, long CompanyId, long ServiceLockId)
            : base(protocol, provider, generator, CompanyId, ServiceLockId)
        {
            cred = provider.GetCredentials();
            mockInvoices = new Dictionary<string, InvoiceStatus>();
            rand = new Random();
            // An empty node list yields null here rather than throwing, so a missing Location
            // element reaches the check below.
            XmlNode location = description.GetElementsByTagName("Location")[0];
            if (location == null)
                throw GetInvalidConfigurationException("Mock", "Location");
            try
            {
                // A missing SaveFolder attribute makes GetNamedItem return null, and the resulting
                // exception becomes a configuration error. The text is used as a path prefix with
                // the identifier appended directly.
                destination = location.Attributes.GetNamedItem("SaveFolder").InnerText;
            }
            catch (Exception)
            {
                throw GetInvalidConfigurationException("Mock", "Location->SaveFolder");
            }
        }

        private String GenerateTransactionID(long invoiceID)
        {
            Guid guid = Guid.NewGuid();
            // For invoice 42 and a hash of -17 this gives "MOCK42--17". The hash is an int, so two
            // identifiers can coincide; then Add in SendInvoice throws and the send fails with
            // EBillerException.
            return "MOCK" + invoiceID.ToString() + "-" + Convert.ToString(guid.GetHashCode());
        }

        protected override InvoiceStatus SendInvoice(long invoiceID)
        {
            try
            {
                string identifier = GenerateTransactionID(invoiceID);
                // The entry is recorded before the XML is generated and written, so a failure
                // below still leaves it in the dictionary as Sent.
                mockInvoices.Add(identifier, InvoiceStatus.Sent);

                byte[] request = m_generator.GetInvoiceXML(invoiceID, identifier);
                File.WriteAllText(this.destination + identifier + ".xml", System.Text.Encoding.UTF8.GetString(request), System.Text.Encoding.UTF8);

                EBillInvoice inv = new EBillInvoice();
                inv.invoiceID = invoiceID;
                inv.identifier = identifier;
                inv.companyId = m_CompanyId;
                inv.status = mockInvoices[identifier];
                inv.data = request;
                m_dataProtocol.SaveInvoice(inv);

                return inv.status;
            }
            catch (Exception ex)
            {
                // Every failure, including duplicate identifiers and file errors, surfaces as
                // EBillerException carrying only the original message.
                throw new EBillerException("Exception while sending invoice. Message: " + ex.Message);
            }
        }

        protected override InvoiceStatus SendInvoiceAsync(long invoiceID)
        {
            try
            {
                // OnUploadInvoiceOpertionCompleted decrements the outgoing counter that
                // UploadInvoiceAsync incremented, on both paths. Errors are therefore reported
                // through the event as Faulted rather than thrown.
                InvoiceStatus result = SendInvoice(invoiceID);
                OnUploadInvoiceOpertionCompleted(this, new UploadInvoiceCompletedEventArgs(result, invoiceID, null, false, null));
                return result;
            }
            catch (Exception ex)
            {
                OnUploadInvoiceOpertionCompleted(this, new UploadInvoiceCompletedEventArgs(InvoiceStatus.Faulted, invoiceID, ex, false, null));
                return InvoiceStatus.Faulted;
            }
        }

        private void updateMockInvoice(String identifier)
        {
            try
            {
                InvoiceStatus s = mockInvoices[identifier];
                if (s.Equals(InvoiceStatus.Sent))
                {
                    // Next(6) yields 0 to 5. Values 0 to 3 pick a new status, while 4 or 5 leave
                    // the invoice Sent, so about one query in three changes nothing.
                    int r = rand.Next(6);
                    switch (r)
                    {
                        case 0:
                            mockInvoices[identifier] = InvoiceStatus.Signed;
                            break;

                        case 1:
                            mockInvoices[identifier] = InvoiceStatus.Returned;
                            break;

                        case 2:
                            mockInvoices[identifier] = InvoiceStatus.Delivered;
                            break;

                        case 3:
                            mockInvoices[identifier] = InvoiceStatus.Rejected;
                            break;
                    }
                }
                else if (s.Equals(InvoiceStatus.Signed) && rand.Next(2) == 0)
                {
                    mockInvoices[identifier] = InvoiceStatus.Signed;
                }
                EBillInvoice inv = new EBillInvoice();
                // The database invoice ID is looked up by identifier, since the dictionary stores
                // only identifiers.
                inv.invoiceID = m_dataProtocol.GetInvoiceIDByIdentifier(m_CompanyId, identifier);
                inv.identifier = identifier;
                inv.status = mockInvoices[identifier];
                inv.companyId = m_CompanyId;
                m_dataProtocol.UpdateInvoice(m_CompanyId, identifier, inv);
            }
            catch (Exception ex)
            {
                throw new EBillerException(ex.Message);
            }
        }

        protected override InvoiceStatus GetInvoiceStatus(string identifier)
        {
            // An identifier not sent through this instance makes the dictionary lookup in
            // updateMockInvoice fail, which surfaces as EBillerException.
            updateMockInvoice(identifier);
            return mockInvoices[identifier];
        }

        protected override EBillInvoice GetInvoiceContent(string identifier)
        {
            updateMockInvoice(identifier);
            return m_dataProtocol.GetInvoice(m_CompanyId, identifier);
        }

        public override void UpdateAllInvoices()
        {
            // Keys are copied first so the loop does not enumerate the dictionary while
            // updateMockInvoice writes to it.
            List<string> list = new List<string>();
            foreach (KeyValuePair<String, InvoiceStatus> kvp in mockInvoices)
                list.Add(kvp.Key);
            foreach (string identifier in list)
                updateMockInvoice(identifier);
        }

        public override void UpdateAllInvoicesAsync()
        {
            this.UpdateAllInvoices();
            AsyncCompletedEventArgs e = new AsyncCompletedEventArgs(null, false, null);
            OnUpdateAllInvoicesOperationCompleted(this, e);
        }

        public override Dictionary<long, InvoiceStatus> GetInvoiceStatuses(long[] invoiceIDs)
        {
            // Every simulated invoice is advanced and saved first, so the statuses read back from
            // the data protocol reflect this pass.
            UpdateAllInvoices();
            return GetStatusesDictionary(invoiceIDs);
        }
        public override void GetInvoiceStatusesAsync(long[] invoiceIDs)
        {
            // The service lock keeps concurrent status refreshes out; when it is already held, the
            // caller gets the already-in-progress exception. The lock is released on both paths.
            // On success it is released before the completion event is raised, so handlers run
            // without it.
            if (m_dataProtocol.LockService(m_ServiceLockId))
                try
                {
                    UpdateAllInvoices();
                    m_dataProtocol.UnLockService(m_ServiceLockId);
                    OnGetInvoiceStatusesOperationCompleted(this, new GetInvoiceStatusesCompletedEventArgs(GetStatusesDictionary(invoiceIDs), null, false, null));
                }
                catch (Exception ex)
                {
                    m_dataProtocol.UnLockService(m_ServiceLockId);
                    EBillerException eBillEx = new EBillerException("Exception while updating invoice statuses. Message: " + ex.Message);
                    ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, eBillEx.Message);
                    throw eBillEx;
                }
            else
                throw GetAsyncActionAlreadyExecutedException();
        }
    }
}
