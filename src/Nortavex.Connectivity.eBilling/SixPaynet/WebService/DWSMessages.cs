/*
 * XML message types for the SixPaynet document web service. Each request carries an Authorization
 * with user name and password plus its own fields, and each reply holds what comes back. Listing,
 * fetching content and delivering shipments each pair a request with a reply. Confirmation has no
 * reply type, and its completed handler takes plain AsyncCompletedEventArgs, so it gives back no
 * result. The completed-event args cast the first async result to the reply type when Result is
 * read.
 */
namespace Nortavex.Connectivity.eBilling.SixPaynet.WebService {
    using System.ComponentModel;
    using System.Xml.Serialization;
    using Nortavex.Connectivity.BSI.AppCode;

    // The messages of the SixPaynet document web service (DWS) used by the DWS proxy.

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentListMsg {
        /// <summary>
        /// XmlSerializer writes this element using the Authorization type, which lives in the
        /// DXPPTypes namespace rather than the shipment one.
        /// </summary>
        public Authorization Authorization { get; set; }
        /// <summary>
        /// IsNullable=true writes a null array entry as an element marked xsi:nil instead of
        /// leaving it out.
        /// </summary>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=true)]
        public ShipmentState[] ShipmentStates { get; set; }
    }

    /// <summary>
    /// A state shipments are listed by; the list request leaves it empty to list them all.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentState {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentListMsgReply {
        /// <summary>
        /// Reported by the service; nothing here checks it against the length of Shipment.
        /// </summary>
        public int entriesFound { get; set; }
        /// <summary>
        /// A flat array: each entry is a repeated Shipment element directly under the reply, with
        /// no wrapping element.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Shipment")]
        public ShipmentListMsgReplyShipment[] Shipment { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentListMsgReplyShipment {
        /// <summary>
        /// The ID that the content and confirmation requests take.
        /// </summary>
        public string ShipmentID { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentContentMsg {
        public Authorization Authorization { get; set; }
        public string ShipmentID { get; set; }
        public bool getAdditionalInfo { get; set; }
        /// <summary>
        /// XmlSerializer writes getAdditionalInfo only when this is true. Left false, the element
        /// is omitted, whatever getAdditionalInfo holds.
        /// </summary>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool getAdditionalInfoSpecified { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentContentMsgReply {
        public Content Content { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentDeliveryMsg {
        public Authorization Authorization { get; set; }
        /// <summary>
        /// The document being delivered, as base64 bytes with its encoding attribute.
        /// </summary>
        public Content Content { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentDeliveryMsgReply {
        /// <summary>
        /// The ID returned for the delivered shipment.
        /// </summary>
        public string ShipmentID { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPShipmentExchange")]
    public partial class ShipmentConfirmationMsg {
        public Authorization Authorization { get; set; }
        public string ShipmentID { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPTypes")]
    public partial class PingMsg {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPTypes")]
    public partial class PingMsgReply {
    }

    /// <summary>
    /// Takes plain AsyncCompletedEventArgs: confirmation reports only an error or cancellation,
    /// with no result.
    /// </summary>
    public delegate void confirmShipmentReceiptCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);

    public delegate void getShipmentListCompletedEventHandler(object sender, getShipmentListCompletedEventArgs e);

    public partial class getShipmentListCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;

        internal getShipmentListCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) :
                base(exception, cancelled, userState) {
            this.results = results;
        }

        public ShipmentListMsgReply Result {
            get {
                // Throws when the call failed or was cancelled before the cast is reached.
                this.RaiseExceptionIfNecessary();
                return ((ShipmentListMsgReply)(this.results[0]));
            }
        }
    }

    public delegate void getShipmentContentCompletedEventHandler(object sender, getShipmentContentCompletedEventArgs e);

    public partial class getShipmentContentCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;

        internal getShipmentContentCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) :
                base(exception, cancelled, userState) {
            this.results = results;
        }

        public ShipmentContentMsgReply Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((ShipmentContentMsgReply)(this.results[0]));
            }
        }
    }

    public delegate void takeShipmentCompletedEventHandler(object sender, takeShipmentCompletedEventArgs e);

    public partial class takeShipmentCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;

        internal takeShipmentCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) :
                base(exception, cancelled, userState) {
            this.results = results;
        }

        public ShipmentDeliveryMsgReply Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((ShipmentDeliveryMsgReply)(this.results[0]));
            }
        }
    }

    public delegate void pingCompletedEventHandler(object sender, pingCompletedEventArgs e);

    public partial class pingCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;

        internal pingCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) :
                base(exception, cancelled, userState) {
            this.results = results;
        }

        /// <summary>
        /// The ping reply has no fields; getting it back only shows that the service answered.
        /// </summary>
        public PingMsgReply Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((PingMsgReply)(this.results[0]));
            }
        }
    }
}
