// Stand-in for the Subsembly EBICS client library (no registry serves it): the bank's answer to
// one request, written to and read from XML (a simplified EBICS response).
using System;
using System.Xml;

namespace Subsembly.EBICS.Response
{
    public class EbicsResponse
    {
        public string TechnicalReturnCode { get; set; }
        public string BusinessReturnCode { get; set; }
        public string OrderID { get; set; }
        /// <summary>The AES transaction key of OrderData, encrypted with the subscriber's encryption key.</summary>
        public byte[] TransactionKey { get; set; }
        /// <summary>Compressed and encrypted download data.</summary>
        public byte[] OrderData { get; set; }
        /// <summary>HPB only: the bank's public keys.</summary>
        public EbicsPubKeyInfo BankAuthenticationPubKey { get; set; }
        public EbicsPubKeyInfo BankEncryptionPubKey { get; set; }

        public XmlDocument ToXml()
        {
            var xml = new XmlDocument();
            var xmlRoot = (XmlElement)xml.AppendChild(xml.CreateElement("ebicsResponse"));
            Add(xmlRoot, "TechnicalReturnCode", TechnicalReturnCode);
            Add(xmlRoot, "BusinessReturnCode", BusinessReturnCode);
            Add(xmlRoot, "OrderID", OrderID);
            Add(xmlRoot, "TransactionKey", TransactionKey == null ? null : Convert.ToBase64String(TransactionKey));
            Add(xmlRoot, "OrderData", OrderData == null ? null : Convert.ToBase64String(OrderData));
            if (BankAuthenticationPubKey != null)
                BankAuthenticationPubKey.WriteTo((XmlElement)xmlRoot.AppendChild(xml.CreateElement("BankAuthenticationPubKey")));
            if (BankEncryptionPubKey != null)
                BankEncryptionPubKey.WriteTo((XmlElement)xmlRoot.AppendChild(xml.CreateElement("BankEncryptionPubKey")));
            return xml;
        }

        public static EbicsResponse Parse(XmlDocument xml)
        {
            var xmlRoot = xml.DocumentElement;
            if (xmlRoot == null || xmlRoot.Name != "ebicsResponse")
                throw new FormatException("No EBICS response.");
            var sTransactionKey = Get(xmlRoot, "TransactionKey");
            var sOrderData = Get(xmlRoot, "OrderData");
            return new EbicsResponse
            {
                TechnicalReturnCode = Get(xmlRoot, "TechnicalReturnCode"),
                BusinessReturnCode = Get(xmlRoot, "BusinessReturnCode"),
                OrderID = Get(xmlRoot, "OrderID"),
                TransactionKey = sTransactionKey == null ? null : Convert.FromBase64String(sTransactionKey),
                OrderData = sOrderData == null ? null : Convert.FromBase64String(sOrderData),
                BankAuthenticationPubKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlRoot.SelectSingleNode("BankAuthenticationPubKey")),
                BankEncryptionPubKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlRoot.SelectSingleNode("BankEncryptionPubKey"))
            };
        }

        private static void Add(XmlElement xmlParent, string sName, string sValue)
        {
            if (sValue != null)
                xmlParent.AppendChild(xmlParent.OwnerDocument.CreateElement(sName)).InnerText = sValue;
        }

        private static string Get(XmlElement xmlParent, string sName)
        {
            return xmlParent.SelectSingleNode(sName)?.InnerText;
        }
    }
}
