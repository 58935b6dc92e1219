namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
	using CodeDom=System.CodeDom;
	using Xml=System.Xml;
	using System.Xml.Serialization;
	
	
	/// <summary>
	/// MERC: The transaction is facilitated in a merchant environment.//PRIV: The transaction is facilitated as a private payment.//PUBL: The transaction is facilitated in a public transport environment.
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
	public enum TransactionEnvironment1Code
	{
		
		/// <summary>
		/// The transaction is facilitated in a merchant environment.
		/// </summary>
		MERC,
		
		/// <summary>
		/// The transaction is facilitated as a private payment.
		/// </summary>
		PRIV,
		
		/// <summary>
		/// The transaction is facilitated in a public transport environment.
		/// </summary>
		PUBL,
	}
}
