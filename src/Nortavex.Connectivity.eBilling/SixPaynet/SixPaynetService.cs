/*
 * Sends invoices to the SixPaynet network through the DWS SOAP client and keeps a local invoice
 * store in step with the network's replies. An upload builds the invoice XML under a generated
 * IC-Ref, stores the invoice as Created, then calls takeShipment synchronously or asynchronously,
 * after which the stored status becomes Sent or Faulted. Status and content queries first pull the
 * shipment list and fetch each shipment's content. Each reply is parsed as a control, confirmation
 * or rejection message, and its status and raw bytes are written back to the store under the
 * IC-Ref. Asynchronous list requests take the service lock before starting, and their completion
 * handlers release it and detach themselves from the shared list event.
 */
using System;
using System.Xml;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.ComponentModel;

using System.Collections.Generic;
using System.Security;
using System.Runtime.InteropServices;
using System.IO;

using Nortavex.Connectivity.eBilling.SixPaynet.WebService;
using Nortavex.Connectivity.eBilling.Interfaces;
using Nortavex.Connectivity.BSI.AppCode;

namespace Nortavex.Connectivity.eBilling.SixPaynet
{
    [Obsolete("CR 41494")]
    public class SixPaynetService : EBillService
    {
        /// <summary>
        /// The single SOAP client used by every operation. Its takeShipmentCompleted handler is
        /// attached once in the constructor, while getShipmentListCompleted handlers are attached
        /// per request and removed when they run.
        /// </summary>
        DWS dwsService;

        public SixPaynetService(IEBillServiceDataProtocol protocol, ICredentialsProvider provider, IEBillInvoiceXMLGenerator generator, XmlDocument description, long CompanyId, long ServiceLockId) : base(protocol, provider, generator, CompanyId, ServiceLockId)
        {
            // Only the first Location element is read. If there is none, the XmlNodeList indexer
            // yields null and the check below reports the missing configuration.
            XmlNode LocationNode = description.GetElementsByTagName("Location")[0];

            if (LocationNode == null)
            {
                throw GetInvalidConfigurationException("SixPaynet", "'Location'");
            }

            dwsService = new DWS();

            try
            {
                // A missing URL attribute makes GetNamedItem return null, so InnerText throws; the
                // catch turns that into a configuration error naming Location->URL.
                dwsService.Url = LocationNode.Attributes.GetNamedItem("URL").InnerText;
            }
            catch (Exception)
            {
                throw GetInvalidConfigurationException("SixPaynet", "'Location->URL'");
            }

            // Attached once for the object's lifetime, so every asynchronous upload started by
            // SendInvoiceAsync reports through OnTakeShipmentCompleted.
            dwsService.takeShipmentCompleted += new takeShipmentCompletedEventHandler(OnTakeShipmentCompleted);
        }

        /// <summary>
        /// Builds the username/password block from the provider on each call rather than caching it
        /// here.
        /// </summary>
        private Authorization GetAuthorization()
        {
            Authorization authorization = null;

            Dictionary<string, object> credentials = m_provider.GetCredentials();

            if (credentials == null)
            {
                LocalizableException ex = new LocalizableException("EBillServiceCredentialsNotProvided", "Credentials are not provided");

                ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, ex.Message);

                throw ex;
            }

            // Both keys must be present and hold SecureString values. Any other credential set,
            // such as one without a password, falls into the certificate branch, which throws.
            if (credentials.ContainsKey("username") && credentials.ContainsKey("password"))
            {
                authorization = new Authorization();
                authorization.UserName = UnsecureString((SecureString)credentials["username"]);
                authorization.Password = UnsecureString((SecureString)credentials["password"]);
            }
            else
            {
                throw new NotImplementedException("SixPaynet certificate is not implemented");
            }

            return authorization;
        }

        /// <summary>
        /// Copies the secure string into unmanaged memory and builds a managed string from it. The
        /// finally block zeroes and frees that buffer even if the conversion fails.
        /// </summary>
        private string UnsecureString(SecureString secstrPassword)
        {
            IntPtr unmanagedString = IntPtr.Zero;
            try
            {
                unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(secstrPassword);
                return Marshal.PtrToStringUni(unmanagedString);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
            }
        }

        /// <summary>
        /// Builds the IC-Ref: "SPN" followed by the decimal hash of a new GUID, so a hash of
        /// -1234567 gives "SPN-1234567". The result depends only on the GUID, not on invoiceID.
        /// </summary>
        private string GenerateICRef(long invoiceID)
        {
            Guid icRef = Guid.NewGuid();

            return "SPN" + Convert.ToString(icRef.GetHashCode());
        }

        private ShipmentDeliveryMsg GetShipmentDeliveryMsg(long invoiceID)
        {
            return GetShipmentDeliveryMsg(invoiceID, GenerateICRef(invoiceID));
        }

        private ShipmentDeliveryMsg GetShipmentDeliveryMsg(long invoiceID, string ic_ref)
        {
            ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Creating shipment message for invoice " + invoiceID);

            // The IC-Ref is passed to the generator together with the invoice ID. Network replies
            // are later matched to the stored invoice by the IC-Ref they carry.
            byte[] invoiceXml = m_generator.GetInvoiceXML(invoiceID, ic_ref);

            ShipmentDeliveryMsg shipmentDeliveryMsg = new ShipmentDeliveryMsg();

            Content content = new Content();
            content.encoding = "UTF-8";
            content.Value = invoiceXml;

            shipmentDeliveryMsg.Content = content;
            // Credentials are resolved before SaveInvoice, so missing credentials throw before any
            // invoice record is written.
            shipmentDeliveryMsg.Authorization = GetAuthorization();

            EBillInvoice eBillInvoice = new EBillInvoice();
            eBillInvoice.data = invoiceXml;
            eBillInvoice.identifier = ic_ref;
            eBillInvoice.invoiceID = invoiceID;
            eBillInvoice.status = InvoiceStatus.Created;
            eBillInvoice.companyId = m_CompanyId;

            // The invoice is stored as Created before any upload, so a later UpdateStatus or
            // UpdateInvoice keyed by this IC-Ref has a record to change.
            m_dataProtocol.SaveInvoice(eBillInvoice);

            return shipmentDeliveryMsg;
        }

        #region sendinvoice

        /// <summary>
        /// Completion handler for SendInvoiceAsync uploads. UserState is the two-element array
        /// built there, holding the invoice ID at index 0 and the IC-Ref at index 1.
        /// </summary>
        private void OnTakeShipmentCompleted(object sender, takeShipmentCompletedEventArgs e)
        {
            ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Got answer for async upload request " + (long)((object[])e.UserState)[0]);

            object[] invoiceInfo = (object[])e.UserState;
            long invoiceID = (long)invoiceInfo[0];
            string invoiceIC_REF = (string)invoiceInfo[1];

            try
            {
                Exception outputException = null;

                InvoiceStatus resultStatus;

                if (e.Error == null)
                {
                    resultStatus = InvoiceStatus.Sent;
                }
                else
                {
                    resultStatus = InvoiceStatus.Faulted;

                    // The error is cast to SoapException. A fault whose code name is Server,
                    // compared case-insensitively, is reported as incorrect credentials; any other
                    // fault is passed on unchanged. An error of another type fails the cast and
                    // ends up in the catch below.
                    if (!((SoapException)e.Error).Code.Name.Equals("Server", StringComparison.OrdinalIgnoreCase))
                    {
                        outputException = e.Error;
                    }
                    else
                    {
                        outputException = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    }
                }

                // The store is updated before subscribers are notified, so a handler that reads
                // the store sees the new status.
                m_dataProtocol.UpdateStatus(m_CompanyId, invoiceIC_REF, resultStatus);

                OnUploadInvoiceOpertionCompleted(this, new UploadInvoiceCompletedEventArgs(resultStatus, invoiceID, outputException, e.Cancelled, e.UserState));
            }
            catch (Exception ex)
            {
                // Any failure while updating or raising the event is reported as Faulted with that
                // exception. This path writes no status itself.
                OnUploadInvoiceOpertionCompleted(this, new UploadInvoiceCompletedEventArgs(InvoiceStatus.Faulted, invoiceID, ex, e.Cancelled, e.UserState));
            }
        }

        /// <summary>
        /// Starts an upload and returns Created at once; the final Sent or Faulted status arrives
        /// later through OnTakeShipmentCompleted.
        /// </summary>
        protected override InvoiceStatus SendInvoiceAsync(long invoiceID)
        {
            try
            {
                string invoiceIC_REF = GenerateICRef(invoiceID);

                ShipmentDeliveryMsg shipment = GetShipmentDeliveryMsg(invoiceID, invoiceIC_REF);

                // The ID and IC-Ref travel as UserState so the completion handler can update the
                // right record. Their order must match the indexes read there.
                object[] invoiceInfo = new object[2];
                invoiceInfo[0] = invoiceID;
                invoiceInfo[1] = invoiceIC_REF;

                dwsService.takeShipmentAsync(shipment, invoiceInfo);

                ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Async upload request sent for invoice " + invoiceID);

                return InvoiceStatus.Created;
            }
            catch (Exception ex)
            {
                // Any failure, including one from message building or credential lookup, is traced
                // and rethrown with the inner message appended. If the failure comes after
                // SaveInvoice, the record stays stored as Created.
                EBillerException eex = new EBillerException("Exception while sending invoice " + invoiceID + ". Message: " + ex.Message);
                ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, eex.Message);
                throw eex;
            }
        }

        /// <summary>
        /// Blocking upload. Only the takeShipment call sits inside the try, so message-building and
        /// SaveInvoice errors propagate unwrapped.
        /// </summary>
        protected override InvoiceStatus SendInvoice(long invoiceID)
        {
            string invoiceIC_REF = GenerateICRef(invoiceID);

            ShipmentDeliveryMsg shipment = GetShipmentDeliveryMsg(invoiceID, invoiceIC_REF);

            try
            {
               dwsService.takeShipment(shipment);
            }
            catch (Exception ex)
            {
                throw new EBillerException("Exception while uploading invoice. Message: " + ex.Message);
            }

            // Reached only when takeShipment returned without throwing; a failed upload leaves the
            // stored status at Created.
            m_dataProtocol.UpdateStatus(m_CompanyId, invoiceIC_REF, InvoiceStatus.Sent);

            return InvoiceStatus.Sent;
        }

        #endregion

        #region invoice status checking

        /// <summary>
        /// The callers pass either a local IC-Ref or a network ShipmentID. When the identifier
        /// appears in the map returned by the refresh, the mapped IC-Ref, under which the invoice is
        /// stored, is used for the lookup instead.
        /// </summary>
        protected override InvoiceStatus GetInvoiceStatus(string identifier)
        {
            try
            {
                // Refreshes the store from the network first, so the status read below reflects
                // replies that arrived since the last refresh.
                Dictionary<string, string> spShipmentIDs = UpdateAllSPInvoices();

                string shareIdentifier = identifier;

                if (spShipmentIDs.ContainsKey(identifier))
                {
                    shareIdentifier = spShipmentIDs[identifier];
                }

                return m_dataProtocol.GetInvoice(m_CompanyId, shareIdentifier).status;
            }
            catch (Exception ex)
            {
                throw new EBillerException("Exception while updating invoice status. Message: " + ex.Message);
            }
        }

        private ShipmentListMsg GetShipmentListMsg()
        {
            ShipmentListMsg ret = new ShipmentListMsg();

            // A one-element ShipmentStates array is sent with its element left at its default
            // value; no state is set here.
            ret.ShipmentStates = new ShipmentState[1];
            ret.Authorization = GetAuthorization();

            return ret;
        }

        /// <summary>
        /// Fetches each listed shipment's content, classifies it by its root element, and writes
        /// the status and raw reply to the store. Returns a map from network ShipmentID to local
        /// IC-Ref for the shipments it could match.
        /// </summary>
        private Dictionary<string,string> ProcessShipmentList(ShipmentListMsgReply listResponse)
        {
            ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Processing shipment list");

            Dictionary<string, string> resultIDs = new Dictionary<string, string>();

            foreach (ShipmentListMsgReplyShipment shipment in listResponse.Shipment)
            {
                string detailsReqID = shipment.ShipmentID;

                ShipmentContentMsg req = new ShipmentContentMsg();
                req.ShipmentID = detailsReqID;
                req.getAdditionalInfo = true;
                req.getAdditionalInfoSpecified = true;
                req.Authorization = GetAuthorization();

                // One blocking getShipmentContent call per shipment, each with its own
                // authorization, so a list of n shipments costs n round trips plus any
                // confirmations.
                ShipmentContentMsgReply resMsg = dwsService.getShipmentContent(req);

                // Default for a root element none of the branches recognise. In that case
                // detailsID stays null, and the shipment is neither stored nor mapped.
                InvoiceStatus detailsStatus = InvoiceStatus.Faulted;
                string detailsID = null;

                using (MemoryStream resStream = new MemoryStream(resMsg.Content.Value))
                {
                    using (XmlReader messageReader = XmlReader.Create(resStream))
                    {
                        // Three Read calls move to the third node of the reply, which the checks
                        // below compare with known root names. Any other node layout before the
                        // root leaves every branch unmatched.
                        messageReader.Read();
                        messageReader.Read();
                        messageReader.Read();
                        if (messageReader.Name == "XML-FSCM-CONTRL-2003A")
                        {
                            // Control messages are recorded as faults, with the IC-Ref taken from
                            // the first IC-Ref element after CONTRL.
                            messageReader.ReadToFollowing("CONTRL");
                            messageReader.ReadToDescendant("IC-Ref");
                            detailsID = messageReader.ReadElementContentAsString();

                            detailsStatus = InvoiceStatus.Faulted;
                        }
                        else if (messageReader.Name == "XML-FSCM-CONFIRMATION-2003A")
                        {
                            // Each ReadToDescendant searches only inside the current element, so
                            // the IC-Ref must sit under CONFIRMATION-STATUS and then
                            // ORIGINAL-MESSAGE.
                            messageReader.ReadToFollowing("CONFIRMATION");
                            messageReader.ReadToDescendant("CONFIRMATION-STATUS");
                            messageReader.ReadToDescendant("ORIGINAL-MESSAGE");
                            messageReader.ReadToDescendant("IC-Ref");
                            detailsID = messageReader.ReadElementContentAsString();

                            // MESSAGE-STATUS is searched forward from the IC-Ref in document
                            // order, and its Status-Code attribute decides between Confirmed and
                            // Faulted.
                            messageReader.ReadToFollowing("MESSAGE-STATUS");
                            if (messageReader.GetAttribute("Status-Code") == "OK")
                            {
                                ShipmentConfirmationMsg confirmation = new ShipmentConfirmationMsg();
                                confirmation.ShipmentID = detailsReqID;
                                confirmation.Authorization = GetAuthorization();

                                // Receipt is confirmed on the network only for OK confirmations,
                                // before the store is updated. A failure here propagates out of
                                // the loop and aborts the remaining shipments.
                                dwsService.confirmShipmentReceipt(confirmation);

                                detailsStatus = InvoiceStatus.Confirmed;
                            }
                            else
                            {
                                detailsStatus = InvoiceStatus.Faulted;
                            }
                        }
                        else if (messageReader.Name == "XML-FSCM-REJECTION-2003A")
                        {
                            // Rejections take the IC-Ref from under the INTERCHANGE element and
                            // are stored as Rejected.
                            messageReader.ReadToFollowing("INTERCHANGE");
                            messageReader.ReadToDescendant("IC-Ref");
                            detailsID = messageReader.ReadElementContentAsString();

                            detailsStatus = InvoiceStatus.Rejected;
                        }

                        if (detailsID != null)
                        {
                            EBillInvoice invoice = new EBillInvoice();
                            // The local invoice ID is looked up from the store by IC-Ref, since
                            // the reply only carries the IC-Ref.
                            invoice.invoiceID = m_dataProtocol.GetInvoiceIDByIdentifier(m_CompanyId, detailsID);
                            invoice.identifier = detailsID;
                            invoice.status = detailsStatus;
                            invoice.companyId = m_CompanyId;
                            // The raw reply bytes are kept with the record, and GetInvoiceContent
                            // later returns them.
                            invoice.responseData = resMsg.Content.Value;

                            m_dataProtocol.UpdateInvoice(m_CompanyId, detailsID, invoice);
                        }
                    }
                }

                // A ShipmentID repeated within one list makes Dictionary.Add throw
                // ArgumentException, which stops the loop with the later shipments unprocessed.
                if (detailsID != null)
                {
                    // The map goes from the network ShipmentID to the local IC-Ref.
                    resultIDs.Add(detailsReqID, detailsID);
                }
            }

            return resultIDs;
        }

        #region GetInvoiceStatuses async

        /// <summary>
        /// Completion handler for GetInvoiceStatusesAsync. UserState carries the long[] of invoice
        /// IDs passed when the request started.
        /// </summary>
        private void OnGetShipmentListCompleted(object sender, getShipmentListCompletedEventArgs e)
        {
            ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Got answer for shipment list async request");

            // Detached first because the list event is shared with
            // OnGetShipmentListUpdateCompleted; left attached, this handler would also run for
            // later update requests.
            dwsService.getShipmentListCompleted -= OnGetShipmentListCompleted;

            try
            {
                if (e.Error == null)
                {
                    // With no entries, completion is reported with a null status dictionary and no
                    // error, and the store is not read.
                    if (e.Result.entriesFound > 0)
                    {
                        ProcessShipmentList(e.Result);
                        OnGetInvoiceStatusesOperationCompleted(sender, new GetInvoiceStatusesCompletedEventArgs(GetStatusesDictionary((long[])e.UserState), e.Error, e.Cancelled, e.UserState));
                    }
                    else
                    {
                        OnGetInvoiceStatusesOperationCompleted(sender, new GetInvoiceStatusesCompletedEventArgs(null, null, e.Cancelled, e.UserState));
                    }
                }
                else
                {
                    Exception ex;
                    // Server faults become the incorrect-credentials exception, as in
                    // OnTakeShipmentCompleted.
                    if (!((SoapException)e.Error).Code.Name.Equals("Server", StringComparison.OrdinalIgnoreCase))
                    {
                        ex = e.Error;
                    }
                    else
                    {
                        ex = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    }

                    OnGetInvoiceStatusesOperationCompleted(sender, new GetInvoiceStatusesCompletedEventArgs(null, ex, e.Cancelled, e.UserState));
                }
            }
            catch(Exception ex)
            {
                OnGetInvoiceStatusesOperationCompleted(this, new GetInvoiceStatusesCompletedEventArgs(null, ex, e.Cancelled, e.UserState));
            }
            finally
            {
                ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "Get invoice statuses async request completed");

                // Releases the lock taken in GetInvoiceStatusesAsync on every outcome, including
                // exceptions thrown by subscribers in the catch.
                m_dataProtocol.UnLockService(m_ServiceLockId);
            }
        }

        #endregion

        #region update all invoices async

        /// <summary>
        /// Completion handler for UpdateAllInvoicesAsync. Unlike the statuses handler, it calls
        /// ProcessShipmentList without checking entriesFound, and it reports only the error and
        /// cancel state.
        /// </summary>
        private void OnGetShipmentListUpdateCompleted(object sender, getShipmentListCompletedEventArgs e)
        {
            ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Got answer for shipment list async request");

            // Detached for the same shared-event reason as in OnGetShipmentListCompleted.
            dwsService.getShipmentListCompleted -= OnGetShipmentListUpdateCompleted;

            try
            {
                if (e.Error == null)
                {
                    ProcessShipmentList(e.Result);

                    OnUpdateAllInvoicesOperationCompleted(this, new AsyncCompletedEventArgs(e.Error, e.Cancelled, e.UserState));
                }
                else
                {
                    Exception ex;
                    if (!((SoapException)e.Error).Code.Name.Equals("Server", StringComparison.OrdinalIgnoreCase))
                    {
                        ex = e.Error;
                    }
                    else
                    {
                        ex = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    }

                    OnUpdateAllInvoicesOperationCompleted(this, new AsyncCompletedEventArgs(ex, e.Cancelled, e.UserState));
                }
            }
            catch (Exception ex)
            {
                OnUpdateAllInvoicesOperationCompleted(this, new AsyncCompletedEventArgs(ex, e.Cancelled, e.UserState));
            }
            finally
            {
                ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "Update invoices async request completed");

                // Releases the lock taken in UpdateAllInvoicesAsync whatever the outcome.
                m_dataProtocol.UnLockService(m_ServiceLockId);
            }
        }

        #endregion

        /// <summary>
        /// Blocking refresh behind every synchronous query. When the list has no entries it returns
        /// an empty map rather than null, so callers can use ContainsKey directly.
        /// </summary>
        private Dictionary<string, string> UpdateAllSPInvoices()
        {
            try
            {
                Dictionary<string, string> resultIDs = null;

                ShipmentListMsgReply listResponse = dwsService.getShipmentList(GetShipmentListMsg());

                if (listResponse.entriesFound > 0)
                {
                    resultIDs = ProcessShipmentList(listResponse);
                }

                if (resultIDs == null)
                {
                    resultIDs = new Dictionary<string, string>();
                }

                return resultIDs;
            }
            catch (Exception ex)
            {
                throw new EBillerException("Exception while updating pending invoices. Message: " + ex.Message);
            }
        }

        /// <summary>
        /// Resolves the identifier the same way as GetInvoiceStatus, but returns the whole stored
        /// record, including any reply bytes saved by ProcessShipmentList.
        /// </summary>
        protected override EBillInvoice GetInvoiceContent(string identifier)
        {
            try
            {
                Dictionary<string, string> spIdentifiers = UpdateAllSPInvoices();

                string shareIdentifier = identifier;

                if (spIdentifiers.ContainsKey(identifier))
                {
                    shareIdentifier = spIdentifiers[identifier];
                }

                EBillInvoice invoice = m_dataProtocol.GetInvoice(m_CompanyId, shareIdentifier);

                return invoice;
            }
            catch (Exception ex)
            {
                throw new EBillerException("Exception while retrieving invoice content. Message: " + ex.Message);
            }
        }

        #endregion

        public override void UpdateAllInvoices()
        {
            try
            {
                UpdateAllSPInvoices();
            }
            catch (Exception ex)
            {
                // The wrapping nests messages, for example "Exception while updating invoices.
                // Message: Exception while updating pending invoices. Message: ...".
                throw new EBillerException("Exception while updating invoices. Message: " + ex.Message);
            }
        }

        public override void UpdateAllInvoicesAsync()
        {
            // Both asynchronous list operations use the same m_ServiceLockId; if LockService
            // refuses, the already-executed exception is thrown.
            if (m_dataProtocol.LockService(m_ServiceLockId))
            {
                try
                {
                    ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "Update invoices async request started");

                    ShipmentListMsg listMsg = GetShipmentListMsg();

                    // Subscribed before the request starts so the completion cannot be missed. The
                    // handler detaches itself and releases the lock.
                    dwsService.getShipmentListCompleted += OnGetShipmentListUpdateCompleted;
                    dwsService.getShipmentListAsync(listMsg);
                }
                catch (Exception ex)
                {
                    // If starting the request throws, the lock is released here, since otherwise
                    // only the completion handler releases it.
                    m_dataProtocol.UnLockService(m_ServiceLockId);

                    EBillerException eex = new EBillerException("Exception while updating invoices. Message: " + ex.Message);
                    ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, eex.Message);

                    throw eex;
                }
            }
            else
            {
                throw GetAsyncActionAlreadyExecutedException();
            }
        }

        /// <summary>
        /// Refreshes from the network, then reads the statuses for the given IDs from the store
        /// through GetStatusesDictionary.
        /// </summary>
        public override Dictionary<long, InvoiceStatus> GetInvoiceStatuses(long[] invoiceIDs)
        {
            try
            {
                UpdateAllSPInvoices();

                return GetStatusesDictionary(invoiceIDs);
            }
            catch (Exception ex)
            {
                throw new EBillerException("Exception while updating invoice statuses. Message: " + ex.Message);
            }
        }

        public override void GetInvoiceStatusesAsync(long[] invoiceIDs)
        {
            // Uses the same lock as UpdateAllInvoicesAsync; a refused lock throws the
            // already-executed exception.
            if (m_dataProtocol.LockService(m_ServiceLockId))
            {
                try
                {
                    ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "Get invoice statuses async request started");

                    ShipmentListMsg listMsg = GetShipmentListMsg();

                    // Like UpdateAllInvoicesAsync, this subscribes before starting the request,
                    // and it passes the invoice IDs as UserState so the handler can build the
                    // status dictionary from them.
                    dwsService.getShipmentListCompleted += OnGetShipmentListCompleted;
                    dwsService.getShipmentListAsync(listMsg, invoiceIDs);
                }
                catch (Exception ex)
                {
                    // Released when the request fails to start, as in UpdateAllInvoicesAsync.
                    m_dataProtocol.UnLockService(m_ServiceLockId);

                    EBillerException eex = new EBillerException("Exception while updating invoice statuses. Message: " + ex.Message);
                    ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, eex.Message);

                    throw eex;
                }
            }
            else
            {
                throw GetAsyncActionAlreadyExecutedException();
            }
        }
    }
}
