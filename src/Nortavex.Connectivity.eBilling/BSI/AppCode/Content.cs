namespace Nortavex.Connectivity.BSI.AppCode {

    /// <summary>
    /// A document carried in a SixPaynet (DWS) message: its bytes in base64, with their encoding.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPTypes")]
    public partial class Content {
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string encoding { get; set; }

        [System.Xml.Serialization.XmlTextAttribute(DataType="base64Binary")]
        public byte[] Value { get; set; }
    }
}
