namespace Nortavex.Business.Finance.VatDeclaration
{
    /// <summary>
    /// The vatDeclarationDetail part of an eCH-0217 VAT declaration element; no caller reads its content.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.ech.ch/xmlns/eCH-0217/1")]
    public partial class vatDeclarationDetailType
    {
    }
}
