/*
 * SOAP client for the PostFinance biller download service, built on the WSE 3 client protocol so
 * that policy filters such as the WS-Security assertions can run on its requests. Each synchronous
 * method packs its arguments, in parameter order, into an object array, calls Invoke with the
 * operation name, and casts the first result to the reply type. The two list operations also have
 * event-based async forms: the Async method creates its operation's callback on first use,
 * InvokeAsync returns through it, and the callback raises the matching Completed event. The data
 * classes map only the reply fields shown; XmlSerializer skips other elements.
 */
namespace Nortavex.Connectivity.eBilling.PostFinance.WebService {
    using System.ComponentModel;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;

    /// <summary>
    /// Client proxy of the PostFinance e-bill download web service (document/literal, wrapped):
    /// invoice reports and processing protocols of a biller.
    /// </summary>
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="BillerDownloadServicesSoap", Namespace=BillerDownloadServices.ServiceNamespace)]
    public class BillerDownloadServices : Microsoft.Web.Services3.WebServicesClientProtocol {

        /// <summary>
        /// Shares the upload service's namespace, so both proxies build their SOAP actions and
        /// message elements in one namespace.
        /// </summary>
        public const string ServiceNamespace = UploadInvoice.ServiceNamespace;
        /// <summary>
        /// Created on the first async call and reused afterwards, so each proxy instance builds it
        /// at most once per operation in sequential use.
        /// </summary>
        private System.Threading.SendOrPostCallback GetInvoiceListWithIDsOperationCompleted;
        private System.Threading.SendOrPostCallback GetProcessProtocolListOperationCompleted;

        /// <summary>
        /// Only the endpoint is set here; no policy is attached in this class.
        /// </summary>
        public BillerDownloadServices(string url) {
            this.Url = url;
        }
        public event GetInvoiceListWithIDsCompletedEventHandler GetInvoiceListWithIDsCompleted;
        public event GetProcessProtocolListCompletedEventHandler GetProcessProtocolListCompleted;

        /// <summary>
        /// The SOAP action is the namespace plus the operation, e.g.
        /// "urn:postfinance:ebill:b2b/GetInvoiceListWithIDs". With the wrapped literal style, the
        /// method name becomes the request element and the parameter names become its children, so
        /// renaming a parameter changes the wire message.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(BillerDownloadServices.ServiceNamespace + "/GetInvoiceListWithIDs", RequestNamespace=BillerDownloadServices.ServiceNamespace, ResponseNamespace=BillerDownloadServices.ServiceNamespace, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public InvoiceReportWithID[] GetInvoiceListWithIDs(string billerID, bool archiveData) {
            // Invoke maps arguments by position, so this order must match the parameter list.
            object[] results = this.Invoke("GetInvoiceListWithIDs", new object[] {
                        billerID,
                        archiveData});
            // A SOAP fault is thrown as a SoapException from Invoke, before this cast runs.
            return ((InvoiceReportWithID[])(results[0]));
        }

        public void GetInvoiceListWithIDsAsync(string billerID, bool archiveData) {
            // Passes a null userState, so Completed handlers see null in UserState.
            this.GetInvoiceListWithIDsAsync(billerID, archiveData, null);
        }

        public void GetInvoiceListWithIDsAsync(string billerID, bool archiveData, object userState) {
            if ((this.GetInvoiceListWithIDsOperationCompleted == null)) {
                this.GetInvoiceListWithIDsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetInvoiceListWithIDsOperationCompleted);
            }
            this.InvokeAsync("GetInvoiceListWithIDs", new object[] {
                        billerID,
                        archiveData}, this.GetInvoiceListWithIDsOperationCompleted, userState);
        }

        /// <summary>
        /// Runs through the SendOrPostCallback when InvokeAsync finishes, on the synchronization
        /// context captured at the call where there is one. With no subscriber, the result and any
        /// error are dropped.
        /// </summary>
        private void OnGetInvoiceListWithIDsOperationCompleted(object arg) {
            if ((this.GetInvoiceListWithIDsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                // The results, error and cancel flag are passed on unchanged; the event args throw
                // only when Result is read.
                this.GetInvoiceListWithIDsCompleted(this, new GetInvoiceListWithIDsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Fetches one invoice file by transaction ID, such as one listed in an
        /// InvoiceReportWithID. This operation has no async form.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(BillerDownloadServices.ServiceNamespace + "/GetInvoiceByID", RequestNamespace=BillerDownloadServices.ServiceNamespace, ResponseNamespace=BillerDownloadServices.ServiceNamespace, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DownloadFile GetInvoiceByID(string billerID, string transactionID) {
            object[] results = this.Invoke("GetInvoiceByID", new object[] {
                        billerID,
                        transactionID});
            return ((DownloadFile)(results[0]));
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(BillerDownloadServices.ServiceNamespace + "/GetProcessProtocolList", RequestNamespace=BillerDownloadServices.ServiceNamespace, ResponseNamespace=BillerDownloadServices.ServiceNamespace, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public ProtocolReport[] GetProcessProtocolList(string billerID, bool archiveData) {
            object[] results = this.Invoke("GetProcessProtocolList", new object[] {
                        billerID,
                        archiveData});
            return ((ProtocolReport[])(results[0]));
        }

        public void GetProcessProtocolListAsync(string billerID, bool archiveData) {
            this.GetProcessProtocolListAsync(billerID, archiveData, null);
        }

        public void GetProcessProtocolListAsync(string billerID, bool archiveData, object userState) {
            if ((this.GetProcessProtocolListOperationCompleted == null)) {
                this.GetProcessProtocolListOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetProcessProtocolListOperationCompleted);
            }
            this.InvokeAsync("GetProcessProtocolList", new object[] {
                        billerID,
                        archiveData}, this.GetProcessProtocolListOperationCompleted, userState);
        }

        /// <summary>
        /// Same pattern as the invoice-list callback: with no subscriber, the result and any error
        /// are dropped.
        /// </summary>
        private void OnGetProcessProtocolListOperationCompleted(object arg) {
            if ((this.GetProcessProtocolListCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetProcessProtocolListCompleted(this, new GetProcessProtocolListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Returns an array, so one create date can yield several protocol files.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(BillerDownloadServices.ServiceNamespace + "/GetProcessProtocol", RequestNamespace=BillerDownloadServices.ServiceNamespace, ResponseNamespace=BillerDownloadServices.ServiceNamespace, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public DownloadFile[] GetProcessProtocol(string billerID, System.DateTime createDate, bool archiveData) {
            // XmlSerializer writes the DateTime as xsd:dateTime. Its Kind decides the offset: Utc
            // gives "Z", Local gives the local offset, and Unspecified gives none.
            object[] results = this.Invoke("GetProcessProtocol", new object[] {
                        billerID,
                        createDate,
                        archiveData});
            return ((DownloadFile[])(results[0]));
        }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace=BillerDownloadServices.ServiceNamespace)]
    public partial class InvoiceReportWithID {
        public string TransactionID { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace=BillerDownloadServices.ServiceNamespace)]
    public partial class ProtocolReport {
        public System.DateTime CreateDate { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace=BillerDownloadServices.ServiceNamespace)]
    public partial class DownloadFile {
        /// <summary>
        /// The base64Binary data type makes XmlSerializer decode the element's text into bytes.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary")]
        public byte[] Data { get; set; }
    }

    public delegate void GetInvoiceListWithIDsCompletedEventHandler(object sender, GetInvoiceListWithIDsCompletedEventArgs e);

    public partial class GetInvoiceListWithIDsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// The raw Invoke results; only the first entry is read.
        /// </summary>
        private object[] results;

        internal GetInvoiceListWithIDsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) :
                base(exception, cancelled, userState) {
            this.results = results;
        }

        public InvoiceReportWithID[] Result {
            get {
                // Throws a TargetInvocationException wrapping Error, or an
                // InvalidOperationException when the call was cancelled. Handlers should check
                // Error and Cancelled before reading Result.
                this.RaiseExceptionIfNecessary();
                return ((InvoiceReportWithID[])(this.results[0]));
            }
        }
    }

    public delegate void GetProcessProtocolListCompletedEventHandler(object sender, GetProcessProtocolListCompletedEventArgs e);

    public partial class GetProcessProtocolListCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;

        internal GetProcessProtocolListCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) :
                base(exception, cancelled, userState) {
            this.results = results;
        }

        public ProtocolReport[] Result {
            get {
                // Same rule as the invoice-list result: reading it after a failed or cancelled
                // call throws.
                this.RaiseExceptionIfNecessary();
                return ((ProtocolReport[])(this.results[0]));
            }
        }
    }
}
