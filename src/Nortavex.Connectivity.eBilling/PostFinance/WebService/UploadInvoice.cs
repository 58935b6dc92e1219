/*
 * SOAP client for the PostFinance invoice upload service, built on the WSE 3 client protocol.
 * UploadFilesReport sends a batch of invoices together with the biller ID and returns an array of
 * processed-invoice entries, each with a transaction ID and a processing state. The async form
 * creates its callback on first use and raises UploadFilesReportCompleted through it. The download
 * proxy takes its ServiceNamespace from here, so the two stay in step.
 */
namespace Nortavex.Connectivity.eBilling.PostFinance.WebService {
    using System.ComponentModel;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;

    /// <summary>
    /// Client proxy of the PostFinance e-bill upload web service (document/literal, wrapped).
    /// </summary>
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="UploadInvoiceSoap", Namespace=UploadInvoice.ServiceNamespace)]
    public class UploadInvoice : Microsoft.Web.Services3.WebServicesClientProtocol {

        /// <summary>
        /// Each SOAP action is this namespace, a slash and the operation name.
        /// </summary>
        public const string ServiceNamespace = "urn:postfinance:ebill:b2b";

        private System.Threading.SendOrPostCallback UploadFilesReportOperationCompleted;

        /// <summary>
        /// Only the endpoint URL is set here.
        /// </summary>
        public UploadInvoice(string url) {
            this.Url = url;
        }

        public event UploadFilesReportCompletedEventHandler UploadFilesReportCompleted;

        /// <summary>
        /// Wrapped literal style: the request element is UploadFilesReport, with children invoices
        /// and billerID in that order, named after the parameters.
        /// </summary>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(UploadInvoice.ServiceNamespace + "/UploadFilesReport", RequestNamespace=UploadInvoice.ServiceNamespace, ResponseNamespace=UploadInvoice.ServiceNamespace, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public ProcessedInvoice[] UploadFilesReport(Invoice[] invoices, string billerID) {
            object[] results = this.Invoke("UploadFilesReport", new object[] {
                        invoices,
                        billerID});
            // A SOAP fault surfaces as a SoapException from Invoke before this cast.
            return ((ProcessedInvoice[])(results[0]));
        }

        /// <summary>
        /// This is the only async overload, so callers must always pass a userState, even if it is
        /// null.
        /// </summary>
        public void UploadFilesReportAsync(Invoice[] invoices, string billerID, object userState) {
            if ((this.UploadFilesReportOperationCompleted == null)) {
                this.UploadFilesReportOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUploadFilesReportOperationCompleted);
            }
            this.InvokeAsync("UploadFilesReport", new object[] {
                        invoices,
                        billerID}, this.UploadFilesReportOperationCompleted, userState);
        }

        /// <summary>
        /// With no subscriber, the result and any error are dropped.
        /// </summary>
        private void OnUploadFilesReportOperationCompleted(object arg) {
            if ((this.UploadFilesReportCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.UploadFilesReportCompleted(this, new UploadFilesReportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace=UploadInvoice.ServiceNamespace)]
    public partial class Invoice {
        public string TransactionID { get; set; }
        public string FileType { get; set; }
        /// <summary>
        /// The bytes are written as base64 text in the Data element.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary")]
        public byte[] Data { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace=UploadInvoice.ServiceNamespace)]
    public partial class ProcessedInvoice {
        public string TransactionID { get; set; }
        /// <summary>
        /// Kept as the service's string; nothing here maps it to InvoiceStatus.
        /// </summary>
        public string ProcessingState { get; set; }
    }

    public delegate void UploadFilesReportCompletedEventHandler(object sender, UploadFilesReportCompletedEventArgs e);

    public partial class UploadFilesReportCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;

        internal UploadFilesReportCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) :
                base(exception, cancelled, userState) {
            this.results = results;
        }

        public ProcessedInvoice[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                // Throws when the call failed or was cancelled, so check Error and Cancelled
                // first.
                return ((ProcessedInvoice[])(this.results[0]));
            }
        }
    }
}
