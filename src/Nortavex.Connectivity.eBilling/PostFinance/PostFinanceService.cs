/*
 * Connects the e-billing framework to the PostFinance upload and download web services. The
 * constructor reads service URLs and the biller ID from a configuration document and builds one
 * proxy for each service. The send paths build an XML invoice, upload it, and record it in the
 * data protocol under a generated transaction ID. The status and content paths refresh every
 * invoice from the download service first, using invoice reports and processing protocols, and
 * then read the local record. The async variants chain callbacks: each handler detaches itself,
 * starts the next web call or raises a completion event, and releases the service lock on every
 * exit path.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Nortavex.Connectivity.eBilling.Interfaces;
using Nortavex.Connectivity.eBilling.PostFinance.PolicyAssertions;
using Nortavex.Connectivity.eBilling.PostFinance.WebService;
using Microsoft.Web.Services3.Design;
using System.Security;
using System.ComponentModel;
using System.Diagnostics;
using System.Web.Services.Protocols;

namespace Nortavex.Connectivity.eBilling.PostFinance
{
    /// <summary>
    /// Every operation signs its web call by setting a username policy on the relevant proxy just
    /// before the call, so credentials are read fresh each time. The download proxy's completion
    /// events are attached per operation and detached by the handler that receives them.
    /// </summary>
    [Obsolete("CR 41494")]
    public sealed class PostFinanceService : EBillService
    {
        /// <summary>
        /// Proxy for the download service, which supplies invoice reports, processing protocols and
        /// downloaded files. Its completion handlers are added only for the duration of one async
        /// chain.
        /// </summary>
        private WebService.BillerDownloadServices downloadProxy;
        /// <summary>
        /// Proxy for the upload service. Its async completion handler is attached once, in the
        /// constructor, and serves every SendInvoiceAsync call.
        /// </summary>
        private WebService.UploadInvoice uploadProxy;
        /// <summary>
        /// Biller ID from the Credentials element, sent with every upload and download request.
        /// </summary>
        private string PostFinanceBillerId;

        /// <summary>
        /// Configuration needs a Location element with DownloadURL and UploadURL attributes and a
        /// Credentials element with a BillerID attribute. Only the first element of each name is
        /// read. Any missing piece raises the base class's invalid-configuration exception naming
        /// the missing item, so no proxy is built from a partial configuration.
        /// </summary>
        public PostFinanceService(IEBillServiceDataProtocol protocol,
            ICredentialsProvider provider,
            IEBillInvoiceXMLGenerator generator,
            XmlDocument description,
            long companyId,
            long ServiceLockId)
            : base(protocol, provider, generator, companyId, ServiceLockId)
        {
            // The XmlNodeList indexer returns null when the index is out of range, so a missing
            // element shows up as null here rather than as an exception.
            XmlNode node = description.GetElementsByTagName("Location")[0];
            if (null == node)
                throw GetInvalidConfigurationException("PostFinance", "Location");
            string downloadUrl = null;
            try
            {
                // GetNamedItem returns null for a missing attribute, and reading InnerText then
                // throws; the catch turns that into a configuration error that names the
                // attribute.
                downloadUrl = node.Attributes.GetNamedItem("DownloadURL").InnerText;
            }
            catch (Exception e)
            {
                throw GetInvalidConfigurationException("PostFinance", "'Location->DownloadURL'");
            }
            string uploadUrl = null;
            try
            {
                uploadUrl = node.Attributes.GetNamedItem("UploadURL").InnerText;
            }
            catch (Exception e)
            {
                throw GetInvalidConfigurationException("PostFinance", "'Location->UploadURL'");
            }
            //
            //User credentials
            //
            node = description.GetElementsByTagName("Credentials")[0];
            if (null == node)
                throw GetInvalidConfigurationException("PostFinance", "Credentials");
            try
            {
                // Same pattern as the URLs: a missing BillerID attribute becomes a configuration
                // error instead of a null reference later on.
                PostFinanceBillerId = node.Attributes.GetNamedItem("BillerID").InnerText;
            }
            catch (Exception e)
            {
                throw GetInvalidConfigurationException("PostFinance", "'Credentials->BillerID'");
            }
            //
            //Создаем proxy
            //
            downloadProxy = new BillerDownloadServices(downloadUrl);
            // The completion handler is attached here once for the object's lifetime;
            // SendInvoiceAsync relies on it being present and does not subscribe again.
            uploadProxy = new UploadInvoice(uploadUrl);
            uploadProxy.UploadFilesReportCompleted +=
                new UploadFilesReportCompletedEventHandler(OnSendInvoiceOpertionCompleted);
        }
        //
        //Creating policy for current provider
        //
        private Policy CreatePolicy(ICredentialsProvider provider)
        {
            // Builds a fresh WS-Security policy from the credentials provider on each call. The
            // result is applied with SetPolicy just before each web request. Credentials must be a
            // dictionary holding "username" and "password" entries of type SecureString; anything
            // else ends in an exception before a request is sent.
            ts.TraceEvent(
                TraceEventType.Verbose,
                0,
                "Creating policy..");
            // Starts with no assertions; the username assertion is added below only after both
            // keys are confirmed present.
            Policy policy = new Policy(new PolicyAssertion[] { });
            Dictionary<string, object> credentials = provider.GetCredentials();
            // A null dictionary means the provider has nothing to offer; the exception is traced
            // and thrown so the caller's wrapper reports it.
            if (null == credentials)
            {
                LocalizableException ex = new LocalizableException(
                    "EBillServiceCredentialsNotProvided",
                    "Credentials are not provided");
                ts.TraceEvent(
                    TraceEventType.Information,
                    0,
                    ex.Message);
                throw ex;
            }
            // Both keys must be present. The cast to SecureString throws InvalidCastException if
            // an entry has another type.
            if (credentials.ContainsKey("username") && credentials.ContainsKey("password"))
            {
                UsernameClientAssertion usernameAssertion = new UsernameClientAssertion(
                    (SecureString)credentials["username"],
                    (SecureString)credentials["password"]);
                policy.Assertions.Add(usernameAssertion);
            }
            else
            {
                LocalizableException ex = new LocalizableException(
                    "EBillServiceEmptyField",
                    "Required field [{fieldName}] is null or empty");
                // Only one field is named even when both are missing. For example, a dictionary
                // holding just "password" reports "username", and one holding just "username"
                // reports the password field.
                if (!credentials.ContainsKey("username"))
                    ex.LocalizableMessage.SetString("fieldName", "username");
                else
                    ex.LocalizableMessage.SetString("fieldName", "passsword");
                ts.TraceEvent(
                    TraceEventType.Information,
                    0,
                    ex.Message);
                throw ex;
            }
            if (credentials.ContainsKey("certificate"))
            {
                CertificateClientAssertion certificateAssertion =
                    new CertificateClientAssertion((System.Security.Cryptography.
                        X509Certificates.X509Certificate2)credentials["certificate"]);
                policy.Assertions.Add(certificateAssertion);
                throw new NotImplementedException("PostFinance certificate is not tested");
            }
            ts.TraceEvent(
                TraceEventType.Verbose,
                0,
                "Policy created");
            return policy;
        }

        /// <summary>
        /// Synchronous send: builds the invoice, uploads it, derives the status from the reply, and
        /// only then stores the record. A failed upload therefore leaves no record. Every exception
        /// is rewrapped as EBillerException, keeping only the message.
        /// </summary>
        protected override InvoiceStatus SendInvoice(long invoiceID)
        {
            try
            {
                //Формируем сообщение для отправки
                WebService.Invoice invoice = CreateInvoiceToSend(invoiceID);
                WebService.Invoice[] invoices =
                {
                    invoice
                };
                // The policy is rebuilt right before the upload, so the credentials are current
                // for each send.
                uploadProxy.SetPolicy(CreatePolicy(m_provider));
                WebService.ProcessedInvoice[] results = uploadProxy.UploadFilesReport(
                    invoices,
                    PostFinanceBillerId);
                // The status is computed before the record is built, so the saved record already
                // carries Sent or Faulted.
                InvoiceStatus status = ProcessSentInvoice(results);
                EBillInvoice eInvoice = CreateEBillInvoice(
                    invoice.Data,
                    invoice.TransactionID,
                    invoiceID,
                    status,
                    m_CompanyId,
                    false);
                m_dataProtocol.SaveInvoice(eInvoice);
                return status;
            }
            catch (Exception e)
            {
                throw new EBillerException("Exception while sending invoice. Message: " + e.Message);
            }
        }

        /// <summary>
        /// Asynchronous send: the invoice is stored with status Created before the upload starts.
        /// The completion handler can then update that record by transaction ID, and the method
        /// returns Created at once. The final status arrives later through
        /// OnSendInvoiceOpertionCompleted.
        /// </summary>
        protected override InvoiceStatus SendInvoiceAsync(long invoiceID)
        {
            WebService.Invoice invoice;
            // Building the invoice is done in its own try block, because no transaction ID exists
            // yet to mark as faulted if this step fails.
            try
            {
                //Формируем сообщение для отправки
                invoice = CreateInvoiceToSend(invoiceID);
            }
            catch (Exception e)
            {
                EBillerException ex = new EBillerException(
                    "Exception while sending invoice " +
                    invoiceID +
                    ". Message: " + e.Message);
                ts.TraceEvent(
                    TraceEventType.Information,
                    0,
                    ex.Message);
                throw ex;
            }
            try
            {
                WebService.Invoice[] invoices =
                {
                    invoice
                };
                uploadProxy.SetPolicy(CreatePolicy(m_provider));
                // The record is saved before the upload is started, so a fast completion callback
                // never looks for a record that does not exist yet.
                EBillInvoice eInvoice = CreateEBillInvoice(
                    invoice.Data,
                    invoice.TransactionID,
                    invoiceID,
                    InvoiceStatus.Created,
                    m_CompanyId,
                    false);
                m_dataProtocol.SaveInvoice(eInvoice);
                // The invoiceID is passed as user state; the completion handler casts it back to
                // long to report which invoice finished.
                uploadProxy.UploadFilesReportAsync(
                   invoices,
                   PostFinanceBillerId,
                   invoiceID);
                return InvoiceStatus.Created;
            }
            catch (Exception e)
            {
                //Save failed status
                try
                {
                    // The failure may have come from CreatePolicy, before any record was saved, so
                    // this update may have nothing to update. Its own errors are swallowed so that
                    // the original exception is the one reported.
                    m_dataProtocol.UpdateStatus(m_CompanyId, invoice.TransactionID, InvoiceStatus.Faulted);
                }
                catch (Exception) { }
                EBillerException ex = new EBillerException(
                    "Exception while sending invoice " +
                    invoiceID +
                    ". Message: " + e.Message);
                ts.TraceEvent(
                    TraceEventType.Information,
                    0,
                    ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Refreshes every PostFinance invoice from the download service and then reads the stored
        /// status, so each lookup costs a full round of downloads.
        /// </summary>
        protected override InvoiceStatus GetInvoiceStatus(string identifier)
        {
            try
            {
                UpdateAllPFInvoices();
                return m_dataProtocol.GetInvoice(m_CompanyId, identifier).status;
            }
            catch (Exception e)
            {
                throw new EBillerException("Exception while updating invoice status. Message: " + e.Message);
            }
        }

        /// <summary>
        /// Completion handler for async uploads. It turns every outcome into one upload-completed
        /// event carrying the invoice ID from the user state: success, an empty reply, a web
        /// service error, or an exception thrown while handling any of these.
        /// </summary>
        private void OnSendInvoiceOpertionCompleted(object sender, UploadFilesReportCompletedEventArgs e)
        {
            try
            {
                if (null == e.Error)
                {
                    WebService.ProcessedInvoice[] pInvoices = e.Result;
                    // A successful call can still return no processed invoices; that case is
                    // reported as Faulted with its own exception. Nothing is stored for it, since
                    // no transaction ID comes back.
                    if (pInvoices.Length > 0)
                    {
                        InvoiceStatus status = ProcessSentInvoice(
                            pInvoices);
                        // The record is located by the transaction ID echoed back in the first
                        // processed invoice, which matches the ID saved by SendInvoiceAsync.
                        m_dataProtocol.UpdateStatus(m_CompanyId,
                            pInvoices[0].TransactionID,
                            status);
                        OnUploadInvoiceOpertionCompleted(this,
                            new UploadInvoiceCompletedEventArgs(
                                status,
                                (long)e.UserState,
                                e.Error,
                                e.Cancelled,
                                e.UserState));
                    }
                    else
                    {
                        OnUploadInvoiceOpertionCompleted(this,
                            new UploadInvoiceCompletedEventArgs(
                                InvoiceStatus.Faulted,
                                (long)e.UserState,
                                new EBillerException("PostFinance Web Service returned 0 lines"),
                                e.Cancelled,
                                e.UserState));
                    }
                }
                else
                {
                    Exception exception = null;
                    // Only a SOAP header fault whose code name equals "FailedAuthentication",
                    // ignoring case, is replaced by the localizable incorrect-credentials
                    // exception. Every other error is passed through unchanged.
                    if (!(e.Error is SoapHeaderException) ||
                        !((SoapHeaderException)e.Error).Code.Name.Equals("FailedAuthentication",
                        StringComparison.OrdinalIgnoreCase))
                        exception = e.Error;
                    else
                        exception = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    OnUploadInvoiceOpertionCompleted(this,
                        new UploadInvoiceCompletedEventArgs(
                            InvoiceStatus.Faulted,
                            (long)e.UserState,
                            exception,
                            e.Cancelled,
                            e.UserState));
                }
            }
            catch (Exception ex)
            {
                OnUploadInvoiceOpertionCompleted(this,
                    new UploadInvoiceCompletedEventArgs(
                        InvoiceStatus.Faulted,
                        (long)e.UserState,
                        ex,
                        e.Cancelled,
                        e.UserState));
            }
        }

        /// <summary>
        /// Builds a record for the data protocol. The payload goes into responseData when
        /// isResponse is true and into data otherwise, so exactly one of the two is set. Uploaded
        /// invoices pass false; files downloaded from the service pass true.
        /// </summary>
        private EBillInvoice CreateEBillInvoice(byte[] data,
            string identifier,
            long invoiceID,
            InvoiceStatus status,
            long companyId,
            bool isResponse)
        {
            EBillInvoice eInvoice = new EBillInvoice();
            eInvoice.data = null;
            eInvoice.responseData = null;
            if (isResponse)
                eInvoice.responseData = data;
            else
                eInvoice.data = data;
            eInvoice.identifier = identifier;
            eInvoice.invoiceID = invoiceID;
            eInvoice.status = status;
            eInvoice.companyId = companyId;
            return eInvoice;
        }

        /// <summary>
        /// Only the first processed invoice decides the status. For example, the states ["ok",
        /// "Error"] give Sent, because the comparison ignores case. An empty array gives Faulted.
        /// </summary>
        private InvoiceStatus ProcessSentInvoice(WebService.ProcessedInvoice[] pInvoices)
        {
            InvoiceStatus status = InvoiceStatus.Faulted;
            if (pInvoices.Length > 0 &&
                String.Equals(pInvoices[0].ProcessingState,
                "OK",
                StringComparison.InvariantCultureIgnoreCase))
                status = InvoiceStatus.Sent;
            return status;
        }
        //
        //Создание счета отправляемого
        //на сервер электронного счета
        //
        private WebService.Invoice CreateInvoiceToSend(long invoiceId)
        {
            // Pairs a newly generated transaction ID with the generator's XML for the invoice. The
            // same ID is embedded in the XML and set on the message, and it later serves as the
            // key of the stored record.
            ts.TraceEvent(
                TraceEventType.Verbose,
                0,
                "Creating invoice message to send (invoiceId={0})",
                invoiceId);
            //
            //id транзакции
            //
            string transactionID = GenerateTransactionID(invoiceId);
            //
            //Получаем XML
            //
            byte[] xml = m_generator.GetInvoiceXML(invoiceId, transactionID);
            //
            //Формируем результат
            //
            WebService.Invoice invoice = new WebService.Invoice();
            // The raw XML bytes from the generator are sent as-is, labelled with the file type
            // "XML".
            invoice.Data = xml;
            invoice.FileType = "XML";
            invoice.TransactionID = transactionID;
            return invoice;
        }
        //
        //Получение неуспешных и отвергнутых
        //идентификаторов транзакций из протокола
        //
        private List<string> GetFailedTransactionIDsFromProtocol(
            XmlDocument protocol)
        {
            // Reads the transaction IDs of failed bills from a processing protocol. A protocol
            // without any NOK_Result element throws, which aborts the whole protocol update in
            // UpdateInvoicesByProtocols.
            ts.TraceEvent(
                TraceEventType.Verbose,
                0,
                "GetFailedTransactionIDsFromProtocol");
            XmlNodeList NOK_Nodes = protocol.GetElementsByTagName("NOK_Result");
            if (NOK_Nodes.Count < 1)
                throw new EBillerException("Wrong number of NOK_Result nodes");
            return GetTransactionIDsList(NOK_Nodes);
        }

        /// <summary>
        /// Unlike the failed-bill reader, a protocol with no RejectedBills element returns null
        /// rather than throwing, and the caller skips null.
        /// </summary>
        private List<string> GetRejectedTransactionIDsFromProtocol(
            XmlDocument protocol)
        {
            ts.TraceEvent(
                TraceEventType.Verbose,
                0,
                "GetRejectedTransactionIDsFromProtocol");
            XmlNodeList NOK_Nodes = protocol.GetElementsByTagName("RejectedBills");
            if (NOK_Nodes.Count < 1)
                return null;
            return GetTransactionIDsList(NOK_Nodes);
        }

        /// <summary>
        /// Collects the transaction IDs of the direct BILL children (name compared ignoring case)
        /// of each given node. Deeper descendants are not searched. A BILL with no TransactionID
        /// child contributes a null entry.
        /// </summary>
        private List<string> GetTransactionIDsList(XmlNodeList Nodes)
        {
            List<string> failedTransactionIDs = new List<string>();
            foreach (object oNode in Nodes)
            {
                XmlNode node = (XmlNode)oNode;
                XmlNodeList childNodes = node.ChildNodes;
                for (int i = 0; i < childNodes.Count; i++)
                {
                    XmlNode TmpNode = childNodes[i];
                    // Any other child elements besides BILL are ignored.
                    if (String.Equals(TmpNode.Name, "BILL", StringComparison.InvariantCultureIgnoreCase))
                    {
                        failedTransactionIDs.Add(GetNodeTransactionID(TmpNode));
                    }
                }
            }
            return failedTransactionIDs;
        }

        //
        //Получение текста дочернего узла node с именем childName
        //
        private string GetNodeChildValue(XmlNode node, string childName)
        {
            // Returns the InnerText of the last direct child whose name matches, ignoring case, or
            // null when none matches. For example, children TransactionID "A" and then "B" give
            // "B".
            string value = null;
            System.Xml.XmlNodeList childNodes = node.ChildNodes;
            for (int i = 0; i < childNodes.Count; i++)
            {
                XmlNode TmpNode = childNodes[i];
                if (String.Equals(TmpNode.Name, childName, StringComparison.InvariantCultureIgnoreCase))
                {
                    value = TmpNode.InnerText;
                }
            }
            return value;
        }

        /// <summary>
        /// Used for BILL nodes in processing protocols; returns null if the node has no
        /// TransactionID child.
        /// </summary>
        private string GetNodeTransactionID(XmlNode node)
        {
            return GetNodeChildValue(node, "TransactionID");
        }

        private int GetNotSignedNumber(XmlNode node)
        {
            return int.Parse(GetNodeChildValue(node, "NOTSIGNED"));
        }
        //
        // Генерация идентификатора транзакции
        // 
        private string GenerateTransactionID(long invoiceID)
        {
            // The ID is "PF", then the invoice ID, then the hash code of a new GUID. For invoice
            // 42 and a hash of -1234567, the result is "PF42-1234567". A negative hash keeps its
            // minus sign. Unique GUIDs can share a hash, so uniqueness is not strictly guaranteed.
            Guid g = Guid.NewGuid();
            return "PF" + invoiceID.ToString() + Convert.ToString(g.GetHashCode());
        }

        /// <summary>
        /// For each invoice report, downloads the invoice file by transaction ID and stores it as
        /// response data with status Confirmed. The local invoice ID is looked up from the same
        /// transaction ID. Null or empty input does nothing.
        /// </summary>
        private void UpdateInvoicesByReports(WebService.InvoiceReportWithID[] invoices)
        {
            if (null != invoices && invoices.Length > 0)
            {
                foreach (WebService.InvoiceReportWithID report in invoices)
                {
                    string identifier = report.TransactionID;
                    // One download request is made for each report, so the cost grows with the
                    // number of reports returned.
                    WebService.DownloadFile downloadedFile = downloadProxy.GetInvoiceByID(PostFinanceBillerId,
                        identifier);
                    EBillInvoice invoice = CreateEBillInvoice(
                        downloadedFile.Data,
                        identifier,
                        m_dataProtocol.GetInvoiceIDByIdentifier(m_CompanyId, identifier),
                        InvoiceStatus.Confirmed,
                        m_CompanyId,
                        true);
                    m_dataProtocol.UpdateInvoice(m_CompanyId, identifier, invoice);
                }
            }
        }

        /// <summary>
        /// For each protocol report, downloads the processing protocols for its creation date and
        /// parses each file as XML. It marks listed failed bills Faulted and listed rejected bills
        /// Rejected, storing the whole protocol file as the response data of each affected invoice.
        /// </summary>
        private void UpdateInvoicesByProtocols(WebService.ProtocolReport[] protocolReports)
        {
            if (null != protocolReports && protocolReports.Length > 0)
            {
                foreach (WebService.ProtocolReport report in protocolReports)
                {
                    // Protocols are fetched by the report's CreateDate, so each report may yield
                    // several files; each file is handled on its own.
                    WebService.DownloadFile[] downloadFiles = downloadProxy.GetProcessProtocol(
                        PostFinanceBillerId,
                        report.CreateDate,
                        false);
                    if (null != downloadFiles && downloadFiles.Length > 0)
                    {
                        foreach (WebService.DownloadFile downloadFile in downloadFiles)
                        {
                            List<string> NOKTransactionIDs, rejectedTransactionIDs;
                            // The stream is needed only while parsing; the ID lists are extracted
                            // inside the using block so the document can be discarded afterwards.
                            using (System.IO.MemoryStream stream = new System.IO.MemoryStream(downloadFile.Data))
                            {
                                XmlDocument downloadedDocument = new XmlDocument();
                                downloadedDocument.Load(stream);
                                // This throws when the file has no NOK_Result element, ending the
                                // whole update at this point. Invoices already updated keep their
                                // new state.
                                NOKTransactionIDs = GetFailedTransactionIDsFromProtocol(downloadedDocument);
                                rejectedTransactionIDs = GetRejectedTransactionIDsFromProtocol(downloadedDocument);
                            }
                            if (null != NOKTransactionIDs)
                            {
                                foreach (string identifier in NOKTransactionIDs)
                                {
                                    EBillInvoice invoice = CreateEBillInvoice(
                                        downloadFile.Data,
                                        identifier,
                                        m_dataProtocol.GetInvoiceIDByIdentifier(m_CompanyId, identifier),
                                        InvoiceStatus.Faulted,
                                        m_CompanyId,
                                        true);
                                    m_dataProtocol.UpdateInvoice(m_CompanyId, identifier, invoice);
                                }
                            }
                            // Rejected IDs are applied after the failed ones, so an ID listed in
                            // both receives the Rejected update last.
                            if (null != rejectedTransactionIDs)
                            {
                                foreach (string transactionID in rejectedTransactionIDs)
                                {
                                    EBillInvoice invoice = CreateEBillInvoice(
                                        downloadFile.Data,
                                        transactionID,
                                        m_dataProtocol.GetInvoiceIDByIdentifier(m_CompanyId, transactionID),
                                        InvoiceStatus.Rejected,
                                        m_CompanyId,
                                        true);
                                    m_dataProtocol.UpdateInvoice(m_CompanyId, transactionID, invoice);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Synchronous refresh shared by the status, content and update methods. The policy must be
        /// set on the download proxy before the two list calls. Invoice reports are applied before
        /// processing protocols, the same order the async chain follows.
        /// </summary>
        private void UpdateAllPFInvoices()
        {
            downloadProxy.SetPolicy(CreatePolicy(m_provider));
            WebService.InvoiceReportWithID[] invoices =
                downloadProxy.GetInvoiceListWithIDs(PostFinanceBillerId, false);
            UpdateInvoicesByReports(invoices);
            // Protocol list retrieval uses the same biller ID and flag as the invoice list above.
            WebService.ProtocolReport[] reports = downloadProxy.GetProcessProtocolList(PostFinanceBillerId, false);
            UpdateInvoicesByProtocols(reports);
        }

        /// <summary>
        /// Refreshes everything and then returns the stored record for the identifier, including
        /// any response data written by the refresh.
        /// </summary>
        protected override EBillInvoice GetInvoiceContent(string identifier)
        {
            try
            {
                UpdateAllPFInvoices();
                return m_dataProtocol.GetInvoice(m_CompanyId, identifier);
            }
            catch (Exception e)
            {
                throw new EBillerException("Exception while retrieving invoice content. Message: " + e.Message);
            }
        }

        /// <summary>
        /// First step of GetInvoiceStatusesAsync. It detaches itself so repeated calls do not stack
        /// handlers. On success it applies the reports and starts the protocol list call, passing
        /// the invoice IDs on as user state. On failure it releases the lock and raises the
        /// statuses event with no result.
        /// </summary>
        private void OnInvoiceListWithIDsCompleted(object sender,
            WebService.GetInvoiceListWithIDsCompletedEventArgs e)
        {
            // Detaching with a new delegate works because delegate equality compares target and
            // method.
            downloadProxy.GetInvoiceListWithIDsCompleted
                -= new WebService.GetInvoiceListWithIDsCompletedEventHandler(OnInvoiceListWithIDsCompleted);
            try
            {
                if (null == e.Error)
                {
                    UpdateInvoicesByReports(e.Result);
                    downloadProxy.GetProcessProtocolListCompleted
                        += new WebService.GetProcessProtocolListCompletedEventHandler(OnGetProcessProtocolListCompleted);
                    // Forwarding e.UserState keeps the caller's invoice-ID array available to
                    // OnGetProcessProtocolListCompleted.
                    downloadProxy.GetProcessProtocolListAsync(PostFinanceBillerId,
                        false,
                        e.UserState);
                }
                else
                {
                    // The lock is released here because this branch ends the chain; on success it
                    // stays held until the second handler finishes.
                    m_dataProtocol.UnLockService(m_ServiceLockId);
                    Exception exception = null;
                    if (!(e.Error is SoapHeaderException) ||
                        !((SoapHeaderException)e.Error).Code.Name.Equals("FailedAuthentication",
                        StringComparison.OrdinalIgnoreCase))
                        exception = e.Error;
                    else
                        exception = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    OnGetInvoiceStatusesOperationCompleted(this,
                        new GetInvoiceStatusesCompletedEventArgs(
                            null,
                            exception,
                            e.Cancelled,
                            e.UserState));
                }
            }
            catch (Exception ex)
            {
                m_dataProtocol.UnLockService(m_ServiceLockId);
                OnGetInvoiceStatusesOperationCompleted(this,
                    new GetInvoiceStatusesCompletedEventArgs(
                        null,
                        ex,
                        e.Cancelled,
                        e.UserState));
            }
        }

        /// <summary>
        /// First step of UpdateAllInvoicesAsync, shaped like OnInvoiceListWithIDsCompleted. It
        /// chains to the update-specific protocol handler and ends with the update-completed event
        /// instead of the statuses event.
        /// </summary>
        private void OnInvoiceListWithIDsUpdateCompleted(object sender,
            WebService.GetInvoiceListWithIDsCompletedEventArgs e)
        {
            downloadProxy.GetInvoiceListWithIDsCompleted
                -= new WebService.GetInvoiceListWithIDsCompletedEventHandler(OnInvoiceListWithIDsUpdateCompleted);
            try
            {
                if (null == e.Error)
                {
                    UpdateInvoicesByReports(e.Result);
                    downloadProxy.GetProcessProtocolListCompleted
                        += new WebService.GetProcessProtocolListCompletedEventHandler(OnGetProcessProtocolListUpdateCompleted);
                    // No user state is passed, since the update event carries no invoice IDs.
                    downloadProxy.GetProcessProtocolListAsync(PostFinanceBillerId,
                        false);
                }
                else
                {
                    m_dataProtocol.UnLockService(m_ServiceLockId);
                    Exception exception = null;
                    if (!(e.Error is SoapHeaderException) ||
                        !((SoapHeaderException)e.Error).Code.Name.Equals(
                                     "FailedAuthentication",
                                     StringComparison.OrdinalIgnoreCase))
                        exception = e.Error;
                    else
                        exception = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    OnUpdateAllInvoicesOperationCompleted(this,
                        new AsyncCompletedEventArgs(
                            exception,
                            e.Cancelled,
                            e.UserState));
                }
            }
            catch (Exception ex)
            {
                m_dataProtocol.UnLockService(m_ServiceLockId);
                OnUpdateAllInvoicesOperationCompleted(this,
                    new AsyncCompletedEventArgs(
                        ex,
                        e.Cancelled,
                        e.UserState));
            }
        }

        /// <summary>
        /// Last step of GetInvoiceStatusesAsync. It applies the protocols and then builds the
        /// status dictionary from the invoice IDs that arrived as user state. Every outcome raises
        /// the statuses event.
        /// </summary>
        private void OnGetProcessProtocolListCompleted(object sender,
            WebService.GetProcessProtocolListCompletedEventArgs e)
        {
            downloadProxy.GetProcessProtocolListCompleted
                -= new WebService.GetProcessProtocolListCompletedEventHandler(OnGetProcessProtocolListCompleted);
            try
            {
                if (null == e.Error)
                {
                    UpdateInvoicesByProtocols(e.Result);
                    // The dictionary is built only after both reports and protocols have been
                    // applied, so it reflects the full refresh.
                    OnGetInvoiceStatusesOperationCompleted(this,
                        new GetInvoiceStatusesCompletedEventArgs(
                            GetStatusesDictionary((long[])e.UserState),
                            e.Error,
                            e.Cancelled,
                            e.UserState));
                }
                else
                {
                    Exception exception = null;
                    if (!(e.Error is SoapHeaderException) ||
                        !((SoapHeaderException)e.Error).Code.Name.Equals("FailedAuthentication",
                        StringComparison.OrdinalIgnoreCase))
                        exception = e.Error;
                    else
                        exception = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    OnGetInvoiceStatusesOperationCompleted(this,
                        new GetInvoiceStatusesCompletedEventArgs(
                            null,
                            exception,
                            e.Cancelled,
                            e.UserState));
                }
            }
            catch (Exception ex)
            {
                OnGetInvoiceStatusesOperationCompleted(this,
                    new GetInvoiceStatusesCompletedEventArgs(
                        null,
                        ex,
                        e.Cancelled,
                        e.UserState));
            }
            finally
            {
                // The finally block releases the service lock whether the handler succeeded,
                // reported an error or threw. This ends the lock taken in GetInvoiceStatusesAsync.
                m_dataProtocol.UnLockService(m_ServiceLockId);
            }
        }

        /// <summary>
        /// Last step of UpdateAllInvoicesAsync: it applies the protocols and raises the
        /// update-completed event with the web error, a credentials exception, or a handling
        /// exception.
        /// </summary>
        private void OnGetProcessProtocolListUpdateCompleted(object sender,
            WebService.GetProcessProtocolListCompletedEventArgs e)
        {
            downloadProxy.GetProcessProtocolListCompleted
                -= new WebService.GetProcessProtocolListCompletedEventHandler(OnGetProcessProtocolListUpdateCompleted);
            try
            {
                if (null == e.Error)
                {
                    UpdateInvoicesByProtocols(e.Result);
                    OnUpdateAllInvoicesOperationCompleted(this,
                        new AsyncCompletedEventArgs(
                            e.Error,
                            e.Cancelled,
                            e.UserState));
                }
                else
                {
                    Exception exception = null;
                    if (!(e.Error is SoapHeaderException) ||
                        !((SoapHeaderException)e.Error).Code.Name.Equals("FailedAuthentication",
                        StringComparison.OrdinalIgnoreCase))
                        exception = e.Error;
                    else
                        exception = new LocalizableException("EBillServiceIncorrectCredentials", "Incorrect account name or password");
                    OnUpdateAllInvoicesOperationCompleted(this,
                        new AsyncCompletedEventArgs(
                            exception,
                            e.Cancelled,
                            e.UserState));
                }
            }
            catch (Exception ex)
            {
                OnUpdateAllInvoicesOperationCompleted(this,
                    new AsyncCompletedEventArgs(
                        ex,
                        e.Cancelled,
                        e.UserState));
            }
            finally
            {
                // Releases the lock taken in UpdateAllInvoicesAsync on every path through this
                // handler.
                m_dataProtocol.UnLockService(m_ServiceLockId);
            }
        }

        /// <summary>
        /// Synchronous full refresh; any failure is rewrapped as EBillerException, keeping only the
        /// message.
        /// </summary>
        public override void UpdateAllInvoices()
        {
            try
            {
                UpdateAllPFInvoices();
            }
            catch (Exception e)
            {
                throw new EBillerException("Exception while updating pending invoices. Message: " + e.Message);
            }
        }

        /// <summary>
        /// Starts the async refresh chain only if the service lock can be taken; otherwise it
        /// throws the base class's already-running exception. From here the lock is owned by the
        /// chain, which must release it in its handlers.
        /// </summary>
        public override void UpdateAllInvoicesAsync()
        {
            // The lock keeps a second async refresh or status query on this service lock ID from
            // running at the same time.
            if (m_dataProtocol.LockService(m_ServiceLockId))
            {
                try
                {
                    ts.TraceEvent(TraceEventType.Information,
                        0,
                        "UpdateAllInvoicesAsync started");
                    downloadProxy.SetPolicy(CreatePolicy(m_provider));
                    // The handler is attached just before the call and detaches itself when it
                    // runs, so each call receives exactly one callback.
                    downloadProxy.GetInvoiceListWithIDsCompleted
                        += new WebService.GetInvoiceListWithIDsCompletedEventHandler(OnInvoiceListWithIDsUpdateCompleted);
                    downloadProxy.GetInvoiceListWithIDsAsync(PostFinanceBillerId, false);
                }
                catch (Exception e)
                {
                    // If starting the call fails, no handler will run to release the lock, so it
                    // is released here before rethrowing.
                    m_dataProtocol.UnLockService(m_ServiceLockId);
                    EBillerException ex = new EBillerException("Exception while updating invoices. Message: " + e.Message);
                    ts.TraceEvent(TraceEventType.Information,
                        0,
                        ex.Message);
                    throw ex;
                }
            }
            else
                throw GetAsyncActionAlreadyExecutedException();
        }

        /// <summary>
        /// Refreshes everything and then builds the status dictionary for the given IDs. Unlike the
        /// other public methods, exceptions from the refresh reach the caller without being
        /// rewrapped.
        /// </summary>
        public override Dictionary<long, InvoiceStatus> GetInvoiceStatuses(long[] invoiceIDs)
        {
            UpdateAllPFInvoices();
            return GetStatusesDictionary(invoiceIDs);
        }

        /// <summary>
        /// Async counterpart of GetInvoiceStatuses. It takes the service lock, attaches the first
        /// chain handler, and starts the invoice list call, carrying the invoice IDs through the
        /// chain as user state.
        /// </summary>
        public override void GetInvoiceStatusesAsync(long[] invoiceIDs)
        {
            if (m_dataProtocol.LockService(m_ServiceLockId))
            {
                try
                {
                    ts.TraceEvent(TraceEventType.Information,
                        0,
                        "GetInvoiceStatusesAsync started");
                    downloadProxy.SetPolicy(CreatePolicy(m_provider));
                    downloadProxy.GetInvoiceListWithIDsCompleted
                        += new WebService.GetInvoiceListWithIDsCompletedEventHandler(OnInvoiceListWithIDsCompleted);
                    // The invoiceIDs array is the user state that
                    // OnGetProcessProtocolListCompleted later casts back to long[].
                    downloadProxy.GetInvoiceListWithIDsAsync(PostFinanceBillerId, false, invoiceIDs);
                }
                catch (Exception e)
                {
                    // The lock is released here only when the call could not be started; otherwise
                    // the chain's handlers release it.
                    m_dataProtocol.UnLockService(m_ServiceLockId);
                    EBillerException ex = new EBillerException("Exception while updating invoice statuses. Message: " + e.Message);
                    ts.TraceEvent(TraceEventType.Information,
                        0,
                        ex.Message);
                    throw ex;
                }
            }
            else
                throw GetAsyncActionAlreadyExecutedException();
        }
    }
}
