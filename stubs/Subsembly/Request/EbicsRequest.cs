// Stand-in for the Subsembly EBICS client library (no registry serves it): the request a contact
// sends, written to and read from XML (a simplified EBICS request, one document per order).
using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace Subsembly.EBICS.Request
{
    public class EbicsRequest
    {
        private const string DateFormat = "yyyy-MM-dd";

        public EbicsVersion Version { get; set; }
        public string HostID { get; set; }
        public string PartnerID { get; set; }
        public string UserID { get; set; }
        /// <summary>INI, HIA, HPB, BTU or BTD.</summary>
        public string OrderType { get; set; }
        public string OrderID { get; set; }
        public string FileName { get; set; }
        public EbicsService Service { get; set; }
        public DateTime? StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        /// <summary>The AES transaction key, encrypted with the bank's encryption key.</summary>
        public byte[] TransactionKey { get; set; }
        /// <summary>Compressed and encrypted order data (INI/HIA: the public keys as XML).</summary>
        public byte[] OrderData { get; set; }
        /// <summary>The subscriber's signature over the SHA-256 of the plain order data.</summary>
        public byte[] SignatureValue { get; set; }
        /// <summary>The authentication signature over GetAuthDigest (not on INI and HIA).</summary>
        public byte[] AuthSignature { get; set; }

        /// <summary>SHA-256 over every field except AuthSignature.</summary>
        public byte[] GetAuthDigest()
        {
            var sb = new StringBuilder();
            foreach (var s in new[]
                     {
                         Version.ToString(), HostID, PartnerID, UserID, OrderType, OrderID, FileName, Service?.ToString(),
                         StartDate?.ToString(DateFormat, CultureInfo.InvariantCulture),
                         EndDate?.ToString(DateFormat, CultureInfo.InvariantCulture),
                         B64(TransactionKey), B64(OrderData), B64(SignatureValue)
                     })
                sb.Append(s).Append('\n');
            using (var sha = SHA256.Create())
            {
                return sha.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString()));
            }
        }

        public XmlDocument ToXml()
        {
            var xml = new XmlDocument();
            var xmlRoot = (XmlElement)xml.AppendChild(xml.CreateElement("ebicsRequest"));
            xmlRoot.SetAttribute("Version", Version.ToString());
            var xmlHeader = Add(xmlRoot, "header");
            Add(xmlHeader, "HostID", HostID);
            Add(xmlHeader, "PartnerID", PartnerID);
            Add(xmlHeader, "UserID", UserID);
            Add(xmlHeader, "OrderType", OrderType);
            Add(xmlHeader, "OrderID", OrderID);
            Add(xmlHeader, "FileName", FileName);
            if (Service != null)
            {
                var xmlService = Add(xmlHeader, Service.ElementName ?? "Service");
                xmlService.SetAttribute("kind", "Service");
                SetAttr(xmlService, "ServiceName", Service.ServiceName);
                SetAttr(xmlService, "Scope", Service.Scope);
                SetAttr(xmlService, "ServiceOption", Service.ServiceOption);
                SetAttr(xmlService, "ContainerType", Service.ContainerType);
                SetAttr(xmlService, "MsgName", Service.MsgName);
                SetAttr(xmlService, "MsgVersion", Service.MsgVersion);
            }
            Add(xmlHeader, "Start", StartDate?.ToString(DateFormat, CultureInfo.InvariantCulture));
            Add(xmlHeader, "End", EndDate?.ToString(DateFormat, CultureInfo.InvariantCulture));
            var xmlBody = Add(xmlRoot, "body");
            Add(xmlBody, "TransactionKey", B64(TransactionKey));
            Add(xmlBody, "OrderData", B64(OrderData));
            Add(xmlBody, "SignatureValue", B64(SignatureValue));
            Add(xmlBody, "AuthSignature", B64(AuthSignature));
            return xml;
        }

        public static EbicsRequest Parse(XmlDocument xml)
        {
            var xmlRoot = xml.DocumentElement;
            if (xmlRoot == null || xmlRoot.Name != "ebicsRequest")
                throw new FormatException("No EBICS request.");
            var xmlHeader = (XmlElement)xmlRoot.SelectSingleNode("header");
            var xmlBody = (XmlElement)xmlRoot.SelectSingleNode("body");
            var aRequest = new EbicsRequest
            {
                Version = (EbicsVersion)Enum.Parse(typeof(EbicsVersion), xmlRoot.GetAttribute("Version")),
                HostID = Get(xmlHeader, "HostID"),
                PartnerID = Get(xmlHeader, "PartnerID"),
                UserID = Get(xmlHeader, "UserID"),
                OrderType = Get(xmlHeader, "OrderType"),
                OrderID = Get(xmlHeader, "OrderID"),
                FileName = Get(xmlHeader, "FileName"),
                StartDate = GetDate(xmlHeader, "Start"),
                EndDate = GetDate(xmlHeader, "End"),
                TransactionKey = GetBytes(xmlBody, "TransactionKey"),
                OrderData = GetBytes(xmlBody, "OrderData"),
                SignatureValue = GetBytes(xmlBody, "SignatureValue"),
                AuthSignature = GetBytes(xmlBody, "AuthSignature")
            };
            if (xmlHeader.SelectSingleNode("*[@kind='Service']") is XmlElement xmlService)
            {
                aRequest.Service = new EbicsService(xmlService.Name)
                {
                    ServiceName = GetAttr(xmlService, "ServiceName"),
                    Scope = GetAttr(xmlService, "Scope"),
                    ServiceOption = GetAttr(xmlService, "ServiceOption"),
                    ContainerType = GetAttr(xmlService, "ContainerType"),
                    MsgName = GetAttr(xmlService, "MsgName"),
                    MsgVersion = GetAttr(xmlService, "MsgVersion")
                };
            }
            return aRequest;
        }

        private static string B64(byte[] vb) => vb == null ? null : Convert.ToBase64String(vb);

        private static XmlElement Add(XmlElement xmlParent, string sName)
        {
            return (XmlElement)xmlParent.AppendChild(xmlParent.OwnerDocument.CreateElement(sName));
        }

        /// <summary>A null value leaves the element out.</summary>
        private static void Add(XmlElement xmlParent, string sName, string sValue)
        {
            if (sValue != null) Add(xmlParent, sName).InnerText = sValue;
        }

        private static void SetAttr(XmlElement xml, string sName, string sValue)
        {
            if (sValue != null) xml.SetAttribute(sName, sValue);
        }

        private static string GetAttr(XmlElement xml, string sName)
        {
            return xml.HasAttribute(sName) ? xml.GetAttribute(sName) : null;
        }

        private static string Get(XmlElement xmlParent, string sName)
        {
            var xml = (XmlElement)xmlParent.SelectSingleNode(sName);
            return xml?.InnerText;
        }

        private static byte[] GetBytes(XmlElement xmlParent, string sName)
        {
            var s = Get(xmlParent, sName);
            return s == null ? null : Convert.FromBase64String(s);
        }

        private static DateTime? GetDate(XmlElement xmlParent, string sName)
        {
            var s = Get(xmlParent, sName);
            return s == null ? (DateTime?)null : DateTime.ParseExact(s, DateFormat, CultureInfo.InvariantCulture);
        }
    }
}
