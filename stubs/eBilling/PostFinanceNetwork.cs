// Stand-in for the PostFinance e-bill web services (upload and download; no such service can be
// had here). Requests sign in with a WS-Security username token; a wrong one gives a
// wsse:FailedAuthentication fault. An upload answers each file OK (FileType XML and well-formed
// XML) or NOK, then processes the OK ones:
//   - no DeliveryInfo/TransactionID matching the file's TransactionID  -> NOK_Result of the protocol
//   - eBillAccountID not a known receiver                              -> RejectedBills of the protocol
//   - otherwise                                                        -> delivered: in the invoice list
// Each upload that leaves a failed or rejected bill writes a processing protocol. Lists without
// archive data show only what has not been downloaded yet.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace EBillingStandIn
{
    public class PostFinanceNetwork
    {
        public static readonly XNamespace Ns = "urn:postfinance:ebill:b2b";
        public static readonly XNamespace Wsse = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";

        private readonly object sync = new object();
        private readonly string user;
        private readonly string password;
        private readonly string billerId;
        private readonly HashSet<string> receivers;
        private readonly List<Document> invoices = new List<Document>();
        private readonly List<Document> protocols = new List<Document>();
        private DateTime lastProtocolDate;

        public PostFinanceNetwork(string user, string password, string billerId, IEnumerable<string> receivers)
        {
            this.user = user;
            this.password = password;
            this.billerId = billerId;
            this.receivers = new HashSet<string>(receivers);
        }

        public XElement Handle(XElement header, XElement operation)
        {
            lock (this.sync)
            {
                this.Authenticate(header);
                if (Value(operation, "billerID") != this.billerId)
                    throw new SoapFault("soap:Client", "Unknown biller " + Value(operation, "billerID"), true);
                bool archive = Value(operation, "archiveData") == "true";
                string name = operation.Name.LocalName;
                switch (name)
                {
                    case "UploadFilesReport":
                        return Reply(name, operation.Descendants(Ns + "Invoice").Select(this.Upload)
                            .Select(r => new XElement(Ns + "ProcessedInvoice",
                                new XElement(Ns + "TransactionID", r.Key),
                                new XElement(Ns + "ProcessingState", r.Value))));
                    case "GetInvoiceListWithIDs":
                        return Reply(name, this.invoices.Where(d => archive || !d.Downloaded)
                            .Select(d => new XElement(Ns + "InvoiceReportWithID", new XElement(Ns + "TransactionID", d.Key))));
                    case "GetInvoiceByID":
                        Document invoice = this.invoices.FirstOrDefault(d => d.Key == Value(operation, "transactionID"));
                        if (invoice == null)
                            throw new SoapFault("soap:Client", "Unknown transaction " + Value(operation, "transactionID"), true);
                        invoice.Downloaded = true;
                        return new XElement(Ns + (name + "Response"), File(name + "Result", invoice.Data));
                    case "GetProcessProtocolList":
                        return Reply(name, this.protocols.Where(d => archive || !d.Downloaded)
                            .Select(d => new XElement(Ns + "ProtocolReport", new XElement(Ns + "CreateDate", d.Key))));
                    case "GetProcessProtocol":
                        DateTime createDate = XmlConvert.ToDateTime(Value(operation, "createDate"), XmlDateTimeSerializationMode.Local);
                        List<Document> found = this.protocols.Where(d => XmlConvert.ToDateTime(d.Key, XmlDateTimeSerializationMode.Local) == createDate && (archive || !d.Downloaded)).ToList();
                        found.ForEach(d => d.Downloaded = true);
                        return Reply(name, found.Select(d => File("DownloadFile", d.Data)));
                    default:
                        throw new SoapFault("soap:Client", "Unknown operation " + name, true);
                }
            }
        }

        private void Authenticate(XElement header)
        {
            XElement token = header == null ? null : header.Descendants(Wsse + "UsernameToken").FirstOrDefault();
            if (token == null || (string)token.Element(Wsse + "Username") != this.user || (string)token.Element(Wsse + "Password") != this.password)
                throw new SoapFault("wsse:FailedAuthentication", "The security token could not be authenticated or authorized", false);
        }

        private static string Value(XElement operation, string localName)
        {
            XElement element = operation.Descendants().FirstOrDefault(e => e.Name.LocalName == localName);
            return element == null ? null : element.Value;
        }

        private static XElement Reply(string operation, IEnumerable<XElement> items)
        {
            return new XElement(Ns + (operation + "Response"), new XElement(Ns + (operation + "Result"), items));
        }

        private static XElement File(string name, byte[] data)
        {
            return new XElement(Ns + name, new XElement(Ns + "Data", Convert.ToBase64String(data)));
        }

        private KeyValuePair<string, string> Upload(XElement file)
        {
            string transactionID = (string)file.Element(Ns + "TransactionID");
            string data = (string)file.Element(Ns + "Data");
            byte[] bytes = string.IsNullOrEmpty(data) ? new byte[0] : Convert.FromBase64String(data);
            XDocument bill = null;
            if ((string)file.Element(Ns + "FileType") == "XML")
            {
                try { bill = XDocument.Load(new MemoryStream(bytes)); }
                catch (XmlException) { }
            }
            if (bill == null)
                return new KeyValuePair<string, string>(transactionID, "NOK");

            XElement deliveryInfo = bill.Descendants("DeliveryInfo").FirstOrDefault();
            var protocol = new XElement("ProcessProtocol", new XElement("BillerID", this.billerId));
            if (deliveryInfo == null || (string)deliveryInfo.Element("TransactionID") != transactionID)
            {
                protocol.Add(new XElement("NOK_Result", Bill(transactionID, "No DeliveryInfo for the transaction")));
            }
            else if (!this.receivers.Contains((string)deliveryInfo.Element("eBillAccountID")))
            {
                protocol.Add(new XElement("NOK_Result"), new XElement("RejectedBills", Bill(transactionID, "Unknown eBill account")));
            }
            else
            {
                this.invoices.Add(new Document { Key = transactionID, Data = bytes });
                return new KeyValuePair<string, string>(transactionID, "OK");
            }
            this.protocols.Add(new Document { Key = this.NextProtocolDate(), Data = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + protocol) });
            return new KeyValuePair<string, string>(transactionID, "OK");
        }

        private static XElement Bill(string transactionID, string reason)
        {
            return new XElement("BILL", new XElement("TransactionID", transactionID), new XElement("Reason", reason));
        }

        /// <summary>
        /// Protocols are known by their creation time, to the second, so each gets its own.
        /// </summary>
        private string NextProtocolDate()
        {
            DateTime now = DateTime.Now;
            now = new DateTime(now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second);
            this.lastProtocolDate = now > this.lastProtocolDate ? now : this.lastProtocolDate.AddSeconds(1);
            return XmlConvert.ToString(this.lastProtocolDate, "yyyy-MM-ddTHH:mm:ss");
        }

        private class Document
        {
            public string Key;
            public byte[] Data;
            public bool Downloaded;
        }
    }
}
