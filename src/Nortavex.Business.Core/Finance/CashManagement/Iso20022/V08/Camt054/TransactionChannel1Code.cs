namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
	using CodeDom=System.CodeDom;
	using Xml=System.Xml;
	using System.Xml.Serialization;
	
	
	/// <summary>
	/// MAIL: Mail.//TLPH: Telephone.//ECOM: Electronic Commerce.//TVPY: Television payment
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
	public enum TransactionChannel1Code
	{
		
		MAIL,
		
		TLPH,
		
		ECOM,
		
		TVPY,
	}
}
