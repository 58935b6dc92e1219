namespace Nortavex.Connectivity.BSI.AppCode {

    /// <summary>
    /// The account a SixPaynet (DWS) request is made for.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.sap.com/DXPPTypes")]
    public partial class Authorization {
        public string UserName { get; set; }
        public string Password { get; set; }
    }
}
