namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
	using CodeDom=System.CodeDom;
	using Xml=System.Xml;
	using System.Xml.Serialization;
	
	
	/// <summary>
	/// MERC: Merchant.//ACCP: Acceptor.//ITAG: Intermediary Gateway.//ACQR: Acquirer.//CISS: Card Issuer.//TAXH: Tax Host.
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
	public enum PartyType4Code
	{
		
		/// <summary>
		/// Merchant
		/// </summary>
		MERC,
		
		/// <summary>
		/// Acceptor
		/// </summary>
		ACCP,
		
		/// <summary>
		/// Intermediary Gateway
		/// </summary>
		ITAG,
		
		/// <summary>
		/// Acquirer
		/// </summary>
		ACQR,
		
		/// <summary>
		/// Card Issuer
		/// </summary>
		CISS,
		
		/// <summary>
		/// Tax Host
		/// </summary>
		TAXH,
	}
}
