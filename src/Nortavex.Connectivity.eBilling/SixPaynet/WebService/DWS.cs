namespace Nortavex.Connectivity.eBilling.SixPaynet.WebService {
    using System.Diagnostics;
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;


    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="DWSBinding", Namespace="http://www.sap.com/DWS")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ShipmentState[]))]
    public class DWS : Microsoft.Web.Services3.WebServicesClientProtocol {
        
        private System.Threading.SendOrPostCallback getShipmentListOperationCompleted;

        private System.Threading.SendOrPostCallback confirmShipmentReceiptOperationCompleted;

        private System.Threading.SendOrPostCallback getShipmentContentOperationCompleted;
        
        private System.Threading.SendOrPostCallback takeShipmentOperationCompleted;
        
        private System.Threading.SendOrPostCallback pingOperationCompleted;

        public DWS() {
        }

        #region members

        public event getShipmentListCompletedEventHandler getShipmentListCompleted;
        
        public event confirmShipmentReceiptCompletedEventHandler confirmShipmentReceiptCompleted;
        
        public event getShipmentContentCompletedEventHandler getShipmentContentCompleted;

        public event takeShipmentCompletedEventHandler takeShipmentCompleted;
        
        public event pingCompletedEventHandler pingCompleted;
        #endregion members

        #region GetShipmentList

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:#getShipmentList", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Bare)]
        [return: System.Xml.Serialization.XmlElementAttribute("ShipmentListMsgReply", Namespace="http://www.sap.com/DXPPShipmentExchange")]
        public ShipmentListMsgReply getShipmentList([System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")] ShipmentListMsg ShipmentListMsg) {
            object[] results = this.Invoke("getShipmentList", new object[] {
                        ShipmentListMsg});
            return ((ShipmentListMsgReply)(results[0]));
        }
        
        public System.IAsyncResult BegingetShipmentList(ShipmentListMsg ShipmentListMsg, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("getShipmentList", new object[] {
                        ShipmentListMsg}, callback, asyncState);
        }
        
        public ShipmentListMsgReply EndgetShipmentList(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((ShipmentListMsgReply)(results[0]));
        }
        
        public void getShipmentListAsync(ShipmentListMsg ShipmentListMsg) {
            this.getShipmentListAsync(ShipmentListMsg, null);
        }
        
        public void getShipmentListAsync(ShipmentListMsg ShipmentListMsg, object userState) {
            if ((this.getShipmentListOperationCompleted == null)) {
                this.getShipmentListOperationCompleted = new System.Threading.SendOrPostCallback(this.OngetShipmentListOperationCompleted);
            }
            this.InvokeAsync("getShipmentList", new object[] {
                        ShipmentListMsg}, this.getShipmentListOperationCompleted, userState);
        }
        
        private void OngetShipmentListOperationCompleted(object arg) {
            if ((this.getShipmentListCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getShipmentListCompleted(this, new getShipmentListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        #endregion GetShipmentList

        #region ConfirmShipmentReceipt

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:#confirmShipmentReceipt", OneWay=true, Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Bare)]
        public void confirmShipmentReceipt([System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")] ShipmentConfirmationMsg ShipmentConfirmationMsg) {
            this.Invoke("confirmShipmentReceipt", new object[] {
                        ShipmentConfirmationMsg});
        }
        
        public System.IAsyncResult BeginconfirmShipmentReceipt(ShipmentConfirmationMsg ShipmentConfirmationMsg, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("confirmShipmentReceipt", new object[] {
                        ShipmentConfirmationMsg}, callback, asyncState);
        }
        
        public void EndconfirmShipmentReceipt(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void confirmShipmentReceiptAsync(ShipmentConfirmationMsg ShipmentConfirmationMsg) {
            this.confirmShipmentReceiptAsync(ShipmentConfirmationMsg, null);
        }
        
        public void confirmShipmentReceiptAsync(ShipmentConfirmationMsg ShipmentConfirmationMsg, object userState) {
            if ((this.confirmShipmentReceiptOperationCompleted == null)) {
                this.confirmShipmentReceiptOperationCompleted = new System.Threading.SendOrPostCallback(this.OnconfirmShipmentReceiptOperationCompleted);
            }
            this.InvokeAsync("confirmShipmentReceipt", new object[] {
                        ShipmentConfirmationMsg}, this.confirmShipmentReceiptOperationCompleted, userState);
        }
        
        private void OnconfirmShipmentReceiptOperationCompleted(object arg) {
            if ((this.confirmShipmentReceiptCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.confirmShipmentReceiptCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        #endregion ConfirmShipmentReceipt

        #region GetShipmentContent

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:#getShipmentContent", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Bare)]
        [return: System.Xml.Serialization.XmlElementAttribute("ShipmentContentMsgReply", Namespace="http://www.sap.com/DXPPShipmentExchange")]
        public ShipmentContentMsgReply getShipmentContent([System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")] ShipmentContentMsg ShipmentContentMsg) {
            object[] results = this.Invoke("getShipmentContent", new object[] {
                        ShipmentContentMsg});
            return ((ShipmentContentMsgReply)(results[0]));
        }
        
        public System.IAsyncResult BegingetShipmentContent(ShipmentContentMsg ShipmentContentMsg, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("getShipmentContent", new object[] {
                        ShipmentContentMsg}, callback, asyncState);
        }
        
        public ShipmentContentMsgReply EndgetShipmentContent(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((ShipmentContentMsgReply)(results[0]));
        }
        
        public void getShipmentContentAsync(ShipmentContentMsg ShipmentContentMsg) {
            this.getShipmentContentAsync(ShipmentContentMsg, null);
        }
        
        public void getShipmentContentAsync(ShipmentContentMsg ShipmentContentMsg, object userState) {
            if ((this.getShipmentContentOperationCompleted == null)) {
                this.getShipmentContentOperationCompleted = new System.Threading.SendOrPostCallback(this.OngetShipmentContentOperationCompleted);
            }
            this.InvokeAsync("getShipmentContent", new object[] {
                        ShipmentContentMsg}, this.getShipmentContentOperationCompleted, userState);
        }
        
        private void OngetShipmentContentOperationCompleted(object arg) {
            if ((this.getShipmentContentCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getShipmentContentCompleted(this, new getShipmentContentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        #endregion GetShipmentContent
        
        #region TakeShipment

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:#takeShipment", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Bare)]
        [return: System.Xml.Serialization.XmlElementAttribute("ShipmentDeliveryMsgReply", Namespace="http://www.sap.com/DXPPShipmentExchange")]
        public ShipmentDeliveryMsgReply takeShipment([System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")] ShipmentDeliveryMsg ShipmentDeliveryMsg) {
            object[] results = this.Invoke("takeShipment", new object[] {
                        ShipmentDeliveryMsg});
            return ((ShipmentDeliveryMsgReply)(results[0]));
        }
        
        public System.IAsyncResult BegintakeShipment(ShipmentDeliveryMsg ShipmentDeliveryMsg, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("takeShipment", new object[] {
                        ShipmentDeliveryMsg}, callback, asyncState);
        }
        
        public ShipmentDeliveryMsgReply EndtakeShipment(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((ShipmentDeliveryMsgReply)(results[0]));
        }
        
        public void takeShipmentAsync(ShipmentDeliveryMsg ShipmentDeliveryMsg) {
            this.takeShipmentAsync(ShipmentDeliveryMsg, null);
        }
        
        public void takeShipmentAsync(ShipmentDeliveryMsg ShipmentDeliveryMsg, object userState) {
            if ((this.takeShipmentOperationCompleted == null)) {
                this.takeShipmentOperationCompleted = new System.Threading.SendOrPostCallback(this.OntakeShipmentOperationCompleted);
            }
            this.InvokeAsync("takeShipment", new object[] {
                        ShipmentDeliveryMsg}, this.takeShipmentOperationCompleted, userState);
        }
        
        private void OntakeShipmentOperationCompleted(object arg) {
            if ((this.takeShipmentCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.takeShipmentCompleted(this, new takeShipmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        #endregion TakeShipment

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:#ping", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Bare)]
        [return: System.Xml.Serialization.XmlElementAttribute("PingMsgReply", Namespace = "http://www.sap.com/DXPPTypes")]
        public PingMsgReply ping([System.Xml.Serialization.XmlElementAttribute(Namespace = "http://www.sap.com/DXPPTypes")] PingMsg PingMsg)
        {
            object[] results = this.Invoke("ping", new object[] {
                        PingMsg});
            return ((PingMsgReply)(results[0]));
        }

        public System.IAsyncResult Beginping(PingMsg PingMsg, System.AsyncCallback callback, object asyncState)
        {
            return this.BeginInvoke("ping", new object[] {
                        PingMsg}, callback, asyncState);
        }

        public PingMsgReply Endping(System.IAsyncResult asyncResult)
        {
            object[] results = this.EndInvoke(asyncResult);
            return ((PingMsgReply)(results[0]));
        }

        public void pingAsync(PingMsg PingMsg)
        {
            this.pingAsync(PingMsg, null);
        }

        public void pingAsync(PingMsg PingMsg, object userState)
        {
            if ((this.pingOperationCompleted == null))
            {
                this.pingOperationCompleted = new System.Threading.SendOrPostCallback(this.OnpingOperationCompleted);
            }
            this.InvokeAsync("ping", new object[] {
                        PingMsg}, this.pingOperationCompleted, userState);
        }

        private void OnpingOperationCompleted(object arg)
        {
            if ((this.pingCompleted != null))
            {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.pingCompleted(this, new pingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
    }
}
