// Stand-in for the SixPaynet document web service (DWS; no such service can be had here): takes
// invoice shipments (XML-FSCM-INVOICE-2003A), checks them and answers each with a response
// message the biller lists, reads and confirms:
//   - not an invoice interchange (other root, no INTERCHANGE)          -> CONTRL (syntax error)
//   - receiver Pid not on the network                                   -> REJECTION
//   - no INVOICE in the interchange                                     -> CONFIRMATION, Status-Code NOK
//   - otherwise                                                         -> CONFIRMATION, Status-Code OK
// A shipment without any IC-Ref can't be answered and is refused with a Client fault. Wrong
// account data gives a Server fault. A listed message stays listed until its receipt is confirmed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace EBillingStandIn
{
    public class SixPaynetNetwork
    {
        public static readonly XNamespace Exchange = "http://www.sap.com/DXPPShipmentExchange";
        public static readonly XNamespace Types = "http://www.sap.com/DXPPTypes";

        private readonly object sync = new object();
        private readonly string user;
        private readonly string password;
        private readonly HashSet<string> receivers;
        private readonly Dictionary<string, byte[]> delivered = new Dictionary<string, byte[]>();
        private readonly List<KeyValuePair<string, byte[]>> responses = new List<KeyValuePair<string, byte[]>>();
        private int lastShipment;

        public SixPaynetNetwork(string user, string password, IEnumerable<string> receivers)
        {
            this.user = user;
            this.password = password;
            this.receivers = new HashSet<string>(receivers);
        }

        /// <summary>
        /// The invoice shipments taken so far, by shipment ID.
        /// </summary>
        public IDictionary<string, byte[]> Delivered
        {
            get { lock (this.sync) return new Dictionary<string, byte[]>(this.delivered); }
        }

        /// <summary>
        /// How many response messages the shipment list holds (not yet confirmed as received).
        /// </summary>
        public int Listed
        {
            get { lock (this.sync) return this.responses.Count; }
        }

        public XElement Handle(XElement operation)
        {
            lock (this.sync)
            {
                switch (operation.Name.LocalName)
                {
                    case "PingMsg":
                        return new XElement(Types + "PingMsgReply");
                    case "ShipmentDeliveryMsg":
                        this.Authorize(operation);
                        return new XElement(Exchange + "ShipmentDeliveryMsgReply",
                            new XElement(Exchange + "ShipmentID", this.Take(Content(operation))));
                    case "ShipmentListMsg":
                        this.Authorize(operation);
                        return new XElement(Exchange + "ShipmentListMsgReply",
                            new XElement(Exchange + "entriesFound", this.responses.Count),
                            this.responses.Select(r => new XElement(Exchange + "Shipment", new XElement(Exchange + "ShipmentID", r.Key))));
                    case "ShipmentContentMsg":
                        this.Authorize(operation);
                        string id = Value(operation, "ShipmentID");
                        byte[] data = this.responses.Where(r => r.Key == id).Select(r => r.Value).FirstOrDefault();
                        if (data == null)
                            throw new SoapFault("soap:Client", "Unknown shipment " + id, true);
                        return new XElement(Exchange + "ShipmentContentMsgReply",
                            new XElement(Exchange + "Content", new XAttribute("encoding", "UTF-8"), Convert.ToBase64String(data)));
                    case "ShipmentConfirmationMsg":
                        this.Authorize(operation);
                        string confirmed = Value(operation, "ShipmentID");
                        this.responses.RemoveAll(r => r.Key == confirmed);
                        return null;
                    default:
                        throw new SoapFault("soap:Client", "Unknown operation " + operation.Name.LocalName, true);
                }
            }
        }

        private void Authorize(XElement operation)
        {
            if (Value(operation, "UserName") != this.user || Value(operation, "Password") != this.password)
                throw new SoapFault("soap:Server", "Authentication failed", true);
        }

        private static string Value(XElement operation, string localName)
        {
            XElement element = operation.Descendants().FirstOrDefault(e => e.Name.LocalName == localName);
            return element == null ? null : element.Value;
        }

        private static byte[] Content(XElement operation)
        {
            string text = Value(operation, "Content");
            if (string.IsNullOrEmpty(text))
                throw new SoapFault("soap:Client", "The shipment has no content", true);
            return Convert.FromBase64String(text);
        }

        private string NextShipmentID()
        {
            return "DWS" + (++this.lastShipment).ToString("D8");
        }

        private string Take(byte[] content)
        {
            XDocument invoice = null;
            try { invoice = XDocument.Load(new MemoryStream(content)); }
            catch (XmlException) { }
            XElement icRef = invoice == null ? null : invoice.Descendants().FirstOrDefault(e => e.Name.LocalName == "IC-Ref");
            if (icRef == null)
                throw new SoapFault("soap:Client", "The shipment has no IC-Ref", true);

            string shipmentID = this.NextShipmentID();
            this.delivered.Add(shipmentID, content);

            XElement interchange = invoice.Root.Element("INTERCHANGE");
            XElement answer;
            if (invoice.Root.Name.LocalName != "XML-FSCM-INVOICE-2003A" || interchange == null)
            {
                answer = new XElement("XML-FSCM-CONTRL-2003A",
                    new XElement("CONTRL",
                        new XElement("IC-Ref", icRef.Value),
                        new XElement("ERROR", "The shipment is not an XML-FSCM-INVOICE-2003A interchange")));
            }
            else
            {
                XElement receiver = interchange.Element("IC-RECEIVER");
                string pid = receiver == null ? null : (string)receiver.Element("Pid");
                if (pid == null || !this.receivers.Contains(pid))
                {
                    answer = new XElement("XML-FSCM-REJECTION-2003A",
                        new XElement("INTERCHANGE",
                            new XElement("IC-SENDER", new XElement("Pid", pid)),
                            new XElement("IC-Ref", icRef.Value)),
                        new XElement("REJECTION", new XElement("REASON", "Unknown receiver")));
                }
                else
                {
                    answer = new XElement("XML-FSCM-CONFIRMATION-2003A",
                        new XElement("CONFIRMATION",
                            new XElement("CONFIRMATION-STATUS",
                                new XElement("ORIGINAL-MESSAGE", new XElement("IC-Ref", icRef.Value))),
                            new XElement("MESSAGE-STATUS",
                                new XAttribute("Status-Code", invoice.Root.Element("INVOICE") != null ? "OK" : "NOK"))));
                }
            }
            this.responses.Add(new KeyValuePair<string, byte[]>(this.NextShipmentID(), Message(answer)));
            return shipmentID;
        }

        /// <summary>
        /// The message as the network hands it out: an XML declaration, a line break, the root.
        /// </summary>
        private static byte[] Message(XElement root)
        {
            return Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n" + root.ToString());
        }
    }
}
