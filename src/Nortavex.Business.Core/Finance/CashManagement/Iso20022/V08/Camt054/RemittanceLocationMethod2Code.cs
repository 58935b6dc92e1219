namespace Nortavex.Business.Finance.CashManagement.Iso20022.V08.Camt054
{
	using CodeDom=System.CodeDom;
	using Xml=System.Xml;
	using System.Xml.Serialization;
	
	
	/// <summary>
	/// FAXI: The remittance advice is sent by fax.//EDIC: The remittance advice is sent following the EDI messaging standards. This means the remittance advice is structured according to the EDI messages standards and sent via the EDI network.//URID: The remittance advice is retrieved by the end customer, via a Web URL (i.e there is a link / URL in the remittance advice / information that the end customer can follow to retrieve the information via a browser.//EMAL: The remittance advice is sent by email.//POST: The remittance advice is sent by postal service.//SMSM: The remittance advice is sent by SMS.
	/// </summary>
	[System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:iso:std:iso:20022:tech:xsd:camt.054.001.08")]
	public enum RemittanceLocationMethod2Code
	{
		
		/// <summary>
		/// The remittance advice is sent by fax.
		/// </summary>
		FAXI,
		
		/// <summary>
		/// The remittance advice is sent following the EDI messaging standards. This means the remittance advice is structured according to the EDI messages standards and sent via the EDI network.
		/// </summary>
		EDIC,
		
		/// <summary>
		/// The remittance advice is retrieved by the end customer, via a Web URL (i.e there is a link / URL in the remittance advice / information that the end customer can follow to retrieve the information via a browser.
		/// </summary>
		URID,
		
		/// <summary>
		/// The remittance advice is sent by email.
		/// </summary>
		EMAL,
		
		/// <summary>
		/// The remittance advice is sent by postal service.
		/// </summary>
		POST,
		
		/// <summary>
		/// The remittance advice is sent by SMS.
		/// </summary>
		SMSM,
	}
}
