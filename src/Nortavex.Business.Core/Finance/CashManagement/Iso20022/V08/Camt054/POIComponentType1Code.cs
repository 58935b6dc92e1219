namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
	using CodeDom=System.CodeDom;
	using Xml=System.Xml;
	using System.Xml.Serialization;
	
	
	/// <summary>
	/// SOFT: The POI is a software.//EMVK: The POI is a EMV kernel stack.//EMVO: The POI is an EMV open.//MRIT: The POI is a magnetic stripe reader.//CHIT: The POI is a EMV chip reader.//SECM: The POI is secure module.//PEDV: The POI is a tamper resistant device.
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
	public enum POIComponentType1Code
	{
		
		SOFT,
		
		EMVK,
		
		EMVO,
		
		MRIT,
		
		CHIT,
		
		SECM,
		
		PEDV,
	}
}
